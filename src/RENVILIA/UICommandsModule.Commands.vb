Namespace RENVILIA
Partial Module UICommandsModule

    ''' <summary>
    ''' Fills G_CommandArray with one definition per command, in name order, and then builds the
    ''' category list. Parameter names are the names each command's handler reads, in the order the
    ''' command text is written. A category filter is a substring test, so no category name may be
    ''' part of another.
    ''' </summary>
    Friend Sub GenerateCommandArray()

        G_CommandArray = Nothing

        AddCommandDefinition("access.summary", "Summarise an Access database", "Files", _
            "Lists the tables of an Access database with their fields and record counts.", _
            NewCommandParameter("file", GME_PARAMETER_TYPE.TYPE_FILE, "The Access database file (.mdb)."))

        AddCommandDefinition("addarea", "Add area and perimeter fields", "Vector data", _
            "Adds an area field and/or a perimeter field to polygon data and fills them with each feature's area and perimeter.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("areafield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The area field.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("perimeterfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The perimeter field.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("areaunits", GME_PARAMETER_TYPE.TYPE_TEXT, "Convert the area, as c(from, to); units: METERS SQUARED, FEET SQUARED, KILOMETERS SQUARED, MILES SQUARED, HECTARES, ACRES.", IsOptional:=True), _
            NewCommandParameter("lengthunits", GME_PARAMETER_TYPE.TYPE_TEXT, "Convert the perimeter, as c(from, to); units: METERS, FEET, KILOMETERS, MILES.", IsOptional:=True), _
            NewCommandParameter("update", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Overwrite the values of fields that already exist (default FALSE).", IsOptional:=True))

        AddCommandDefinition("addcodedfield", "Add a coded field", "Vector data", _
            "Adds a field to a table and fills it with a constant, a sequence, a repeated list of values, or random values from a normal or uniform distribution.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TABLE, "The input table or feature data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field to add.", IsOutput:=True), _
            NewCommandParameter("type", GME_PARAMETER_TYPE.TYPE_LIST, "The field type (default SHORT); options: SHORT, LONG, FLOAT, DOUBLE, STRING, DATE.", IsOptional:=True), _
            NewCommandParameter("constant", GME_PARAMETER_TYPE.TYPE_TEXT, "One value for every record.", IsOptional:=True), _
            NewCommandParameter("sequence", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "A sequence, as c(start, increment).", IsOptional:=True), _
            NewCommandParameter("repeat", GME_PARAMETER_TYPE.TYPE_TEXT, "A list of values, as c(a, b, ...), repeated over the records.", IsOptional:=True), _
            NewCommandParameter("normal", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "Random values from a normal distribution, as c(mean, sd).", IsOptional:=True), _
            NewCommandParameter("uniform", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "Random values from a uniform distribution, as c(min, max).", IsOptional:=True), _
            NewCommandParameter("update", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Overwrite the values of a field that already exists (default FALSE).", IsOptional:=True))

        AddCommandDefinition("addlength", "Add a length field", "Vector data", _
            "Adds a length field to polyline data and fills it with each feature's length.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_LINE, "The input polyline data source.", GetFields:=True), _
            NewCommandParameter("lengthfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The length field.", IsOutput:=True), _
            NewCommandParameter("lengthunits", GME_PARAMETER_TYPE.TYPE_TEXT, "Convert the length, as c(from, to); units: METERS, FEET, KILOMETERS, MILES.", IsOptional:=True), _
            NewCommandParameter("update", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Overwrite the values of a field that already exists (default FALSE).", IsOptional:=True))

        AddCommandDefinition("addxy", "Add coordinate fields", "Vector data", _
            "Adds coordinate fields and fills them: X and Y for points; the envelope and the end points for lines; the envelope, the centroid and the label point for polygons.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source."), _
            NewCommandParameter("env", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Add the envelope (minimum, maximum and middle) of lines and polygons (default FALSE).", IsOptional:=True), _
            NewCommandParameter("centroid", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Add the centroid of polygons (default FALSE).", IsOptional:=True), _
            NewCommandParameter("label", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Add the label point of polygons (default TRUE).", IsOptional:=True), _
            NewCommandParameter("ends", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Add the start and end points of lines (default TRUE).", IsOptional:=True), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "A prefix for the new field names.", IsOptional:=True))

        AddCommandDefinition("citation", "Citation", "Tools", _
            "Shows the suggested citation for the program and for the R tools it uses.")

        AddCommandDefinition("clipraster", "Clip a raster", "Rasters", _
            "Clips a raster to the polygons of a feature data source (or to their extent), or to an extent.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("clip", GME_PARAMETER_TYPE.TYPE_FEATURE, "The features to clip to (cells whose centres lie in a polygon are kept).", IsOptional:=True), _
            NewCommandParameter("toextent", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Clip to the extent of the clip features rather than to their polygons (default FALSE).", IsOptional:=True), _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_EXTENT, "The extent to clip to instead, as c(xmin, xmax, ymin, ymax).", IsOptional:=True))

        AddCommandDefinition("convert.polygonstoraster", "Convert polygons to a raster", "Rasters", _
            "Writes a new raster over the extent of the polygons: cells whose centres lie in a polygon take its field value (text values become codes listed in the raster's attribute table), the others are NoData.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field whose values the cells take.", GetFields:=True), _
            NewCommandParameter("cellsize", GME_PARAMETER_TYPE.TYPE_REAL, "The cell size."))

        AddCommandDefinition("convert.units", "Convert units", "Tools", _
            "Converts a value from one unit to one or more other units of the same kind (length or area).", _
            NewCommandParameter("value", GME_PARAMETER_TYPE.TYPE_REAL, "The value to convert."), _
            NewCommandParameter("units", GME_PARAMETER_TYPE.TYPE_TEXT, "The units as c(from, to, ...): the first is the unit of the value, the others the units to convert to (M, FT, KM, MI, M2, FT2, KM2, MI2, HECTARES, ACRES)."))

        AddCommandDefinition("copyfeaturedataset", "Copy features", "Vector data", _
            "Copies the features that match a where clause (all of them without one) into a new feature data source of the same geometry type.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FEATURE, "The output feature data source.", IsOutput:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the features to copy.", IsOptional:=True), _
            NewCommandParameter("copyfields", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Copy the attribute fields too (default TRUE).", IsOptional:=True))

        AddCommandDefinition("delimiter", "Set the delimiter", "Tools", _
            "Sets the character that separates the fields of the text tables the program reads and writes.", _
            NewCommandParameter("char", GME_PARAMETER_TYPE.TYPE_LIST, "A keyword or the delimiting character itself; options: COMMA, SPACE, TAB, SEMICOLON, COLON, NONE."))

        AddCommandDefinition("deletefeatures", "Delete features", "Vector data", _
            "Deletes the features that match a where clause.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source."), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the features to delete."))

        AddCommandDefinition("deletefield", "Delete fields", "Vector data", _
            "Deletes fields from a feature data source: one name, a c(...) list of names, * for all non-system fields, or a name with a leading and/or trailing *.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field(s) to delete.", GetFields:=True, MultiChoice:=True))

        AddCommandDefinition("download", "Download a file", "Files", _
            "Downloads the file at a URL into a folder, under the last part of the URL.", _
            NewCommandParameter("url", GME_PARAMETER_TYPE.TYPE_TEXT, "The URL of the file."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (created if needed).", IsOutput:=True), _
            NewCommandParameter("overwrite", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Replace a file of the same name (default FALSE).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimsei1", "Stochastic SEI simulation", "Epidemics and simulations", _
            "Runs a stochastic SEI epidemic model a number of times and writes the summary statistics of each class over time, and the times to first fade-out and to extinction, as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder for the CSV files."), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("timestep", GME_PARAMETER_TYPE.TYPE_REAL, "The time step of the output time series."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The initial number of exposed in each exposed stage (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The initial number of infectious in each infectious stage (default 0).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The rate of leaving each exposed stage."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The rate of leaving each infectious stage."), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_FILE, "A debug file to write (overwritten).", IsOptional:=True, IsOutput:=True))

        AddCommandDefinition("epi.stochsimspom", "Stochastic patch occupancy simulation", "Epidemics and simulations", _
            "Runs the patch occupancy model a number of times and writes the summed T and V vectors of every run as an R script of two matrices.", _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The input population data file."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output R script file.", IsOutput:=True), _
            NewCommandParameter("model", GME_PARAMETER_TYPE.TYPE_LIST, "The model to run; options: R2, D2."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of runs (default 1).", IsOptional:=True), _
            NewCommandParameter("initinf", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infected patches.", IsOptional:=True), _
            NewCommandParameter("nv", GME_PARAMETER_TYPE.TYPE_INTEGER, "The length of the V vector."), _
            NewCommandParameter("nt", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps (the length of the T vector)."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter beta."), _
            NewCommandParameter("delta", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter delta."), _
            NewCommandParameter("kappa", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter kappa."), _
            NewCommandParameter("psi", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter psi."), _
            NewCommandParameter("mu", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter mu."), _
            NewCommandParameter("phi", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter phi."), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter rho."), _
            NewCommandParameter("tau", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter tau."), _
            NewCommandParameter("timesteps", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps to write.", IsOptional:=True), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_INTEGER, "The length of the burn-in (default 1).", IsOptional:=True), _
            NewCommandParameter("writedata", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the data of each run (default FALSE).", IsOptional:=True), _
            NewCommandParameter("writelimit", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of runs whose data are written.", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True))

        AddCommandDefinition("export.asciigrid", "Export a raster to an ASCII grid", "Rasters", _
            "Writes one band of a raster to an ASCII grid text file (a six-line header, then one line of values per row).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output ASCII grid file.", IsOutput:=True), _
            NewCommandParameter("band", GME_PARAMETER_TYPE.TYPE_INTEGER, "The band to write (0 for the first, the default).", IsOptional:=True), _
            NewCommandParameter("nodata", GME_PARAMETER_TYPE.TYPE_TEXT, "The value written for NoData cells (default the raster's NoData value).", IsOptional:=True))

        AddCommandDefinition("export.csv", "Export a table to a text file", "Files", _
            "Writes the rows of a table as delimited text to a new file. With transpose, each field becomes one line: its name followed by its value in every row.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TABLE, "The input table or feature data source."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output text file (must not exist).", IsOutput:=True), _
            NewCommandParameter("transpose", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write one line per field instead of one line per row (default FALSE).", IsOptional:=True))

        AddCommandDefinition("field.find", "Find the field with the largest or smallest value", "Vector data", _
            "For each record, writes the name of the field that holds the largest value and/or of the one that holds the smallest into new fields. The fields searched are those whose names start with a prefix, or a list of names.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TABLE, "The input table or feature data source.", GetFields:=True), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "Search the fields whose names start with this prefix.", IsOptional:=True), _
            NewCommandParameter("fields", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "Search these fields, as c(a, b, ...).", IsOptional:=True, GetFields:=True, MultiChoice:=True), _
            NewCommandParameter("maxfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The new field for the name of the field with the largest value.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("minfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The new field for the name of the field with the smallest value.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("type", GME_PARAMETER_TYPE.TYPE_LIST, "The type of the new fields (default LONG); options: SHORT, LONG, FLOAT, DOUBLE, STRING, DATE.", IsOptional:=True), _
            NewCommandParameter("removeprefix", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Leave the prefix off the names written (default FALSE).", IsOptional:=True))

        AddCommandDefinition("field.rename", "Rename a field", "Vector data", _
            "Renames a field: its values are copied into a new field of the same type and the old field is deleted.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TABLE, "The input table or feature data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field to rename.", GetFields:=True), _
            NewCommandParameter("newfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The new name.", IsOutput:=True))

        AddCommandDefinition("file.append", "Append text files", "Files", _
            "Appends text files, in the order given, into a new file.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The input files, as c(...) (two or more)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output file (must not exist).", IsOutput:=True), _
            NewCommandParameter("header", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Every file starts with a header line: only the first file's is kept (default FALSE).", IsOptional:=True))

        AddCommandDefinition("file.countlines", "Count the lines of a text file", "Files", _
            "Counts the lines of a text file, or only the lines that contain a text.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The input file."), _
            NewCommandParameter("match", GME_PARAMETER_TYPE.TYPE_TEXT, "Count only lines containing this text.", IsOptional:=True))

        AddCommandDefinition("file.extractlines", "Extract lines from a text file", "Files", _
            "Copies a range of lines of a text file (counted from 1) into a new file.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The input file."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output file (must not exist).", IsOutput:=True), _
            NewCommandParameter("startline", GME_PARAMETER_TYPE.TYPE_INTEGER, "The first line to copy (default 1).", IsOptional:=True), _
            NewCommandParameter("endline", GME_PARAMETER_TYPE.TYPE_INTEGER, "The last line to copy; below startline copies to the end of the file (default).", IsOptional:=True))

        AddCommandDefinition("file.readlines", "Read lines from a text file", "Files", _
            "Writes a range of lines of a text file (counted from 1) to the output window.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The input file."), _
            NewCommandParameter("startline", GME_PARAMETER_TYPE.TYPE_INTEGER, "The first line to read (default 1).", IsOptional:=True), _
            NewCommandParameter("endline", GME_PARAMETER_TYPE.TYPE_INTEGER, "The last line to read; below startline reads to the end of the file (default).", IsOptional:=True))

        AddCommandDefinition("file.split", "Split a text file", "Files", _
            "Splits a text file into a number of files of about equal length, named prefix1, prefix2, ... with the input's extension.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The input file (with an extension)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (created if needed).", IsOutput:=True), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of files to write."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default part).", IsOptional:=True), _
            NewCommandParameter("header", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of header lines, repeated at the top of every file (default 0).", IsOptional:=True), _
            NewCommandParameter("match", GME_PARAMETER_TYPE.TYPE_TEXT, "Continue each file up to the next line that starts with this text.", IsOptional:=True))

        AddCommandDefinition("graph.createfrompoints", "Graph from points", "Graphs and networks", _
            "Joins every pair of points closer than a threshold distance with an edge, and writes the node and edge lists to text files.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The node points.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique (integer) ID field of the nodes.", GetFields:=True), _
            NewCommandParameter("weightfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A node weight field.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("threshold", GME_PARAMETER_TYPE.TYPE_REAL, "The largest distance at which two nodes are joined."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output edges.", IsOutput:=True), _
            NewCommandParameter("nodefile", GME_PARAMETER_TYPE.TYPE_FILE, "The output node file (delimited text).", IsOutput:=True), _
            NewCommandParameter("edgefile", GME_PARAMETER_TYPE.TYPE_FILE, "The output edge file (delimited text).", IsOutput:=True))

        AddCommandDefinition("graph.createfrompolygons", "Graph from polygons", "Graphs and networks", _
            "Joins every pair of polygons whose boundaries are closer than a threshold distance with an edge between their centres, and writes the boundary links, the node points and the node and edge lists.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The node polygons.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique (integer) ID field of the nodes.", GetFields:=True), _
            NewCommandParameter("weightfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A node weight field.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("threshold", GME_PARAMETER_TYPE.TYPE_REAL, "The largest distance at which two nodes are joined."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output edges.", IsOutput:=True), _
            NewCommandParameter("outlinks", GME_PARAMETER_TYPE.TYPE_LINE, "The output boundary-to-boundary links.", IsOutput:=True), _
            NewCommandParameter("outnodes", GME_PARAMETER_TYPE.TYPE_POINT, "The output node points.", IsOutput:=True), _
            NewCommandParameter("centroid", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Place nodes at the centroids (default TRUE) or at the label points.", IsOptional:=True), _
            NewCommandParameter("nodefile", GME_PARAMETER_TYPE.TYPE_FILE, "The output node file (delimited text).", IsOutput:=True), _
            NewCommandParameter("edgefile", GME_PARAMETER_TYPE.TYPE_FILE, "The output edge file (delimited text).", IsOutput:=True))

        AddCommandDefinition("graph.generate", "Generate a graph", "Graphs and networks", _
            "Builds a graph from node points and edge lines (line ends snapped to nodes) or from node and edge files, and writes it to an XML file.", _
            NewCommandParameter("nodes", GME_PARAMETER_TYPE.TYPE_POINT, "The node points.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("nodeuidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the nodes.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("edges", GME_PARAMETER_TYPE.TYPE_LINE, "The edge lines.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("edgeuidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the edges.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("weightfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "An edge weight field (default: the straight distance between its nodes).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("tolerance", GME_PARAMETER_TYPE.TYPE_REAL, "The snapping distance of line ends to nodes.", IsOptional:=True), _
            NewCommandParameter("bidirectional", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Edges run both ways (default TRUE).", IsOptional:=True), _
            NewCommandParameter("nodefile", GME_PARAMETER_TYPE.TYPE_FILE, "A node file: ID, X, Y[, weight], with a header line.", IsOptional:=True), _
            NewCommandParameter("edgefile", GME_PARAMETER_TYPE.TYPE_FILE, "An edge file: ID, from node, to node, [weight,] two-way (T/F), with a header line.", IsOptional:=True), _
            NewCommandParameter("distanceweighted", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Weight the file's edges by their length; the edge file then has no weight column (default TRUE).", IsOptional:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output graph file (XML).", IsOutput:=True))

        AddCommandDefinition("graph.generatefdcore", "Visibility graph", "Graphs and networks", _
            "Builds the visibility graph between the outer ring vertices of polygons and writes it to an XML file.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The polygons."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output graph file (XML).", IsOutput:=True), _
            NewCommandParameter("outnodes", GME_PARAMETER_TYPE.TYPE_POINT, "The output nodes (with outedges).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("outedges", GME_PARAMETER_TYPE.TYPE_LINE, "The output edges (with outnodes).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("outlos", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output line of sight polygons.", IsOptional:=True, IsOutput:=True))

        AddCommandDefinition("graph.genmesh", "Triangular mesh", "Graphs and networks", _
            "Writes a mesh of equilateral triangles over the extent of a data source: its nodes as points, its sides as lines.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The data source whose extent is covered."), _
            NewCommandParameter("edgelength", GME_PARAMETER_TYPE.TYPE_REAL, "The side length of the triangles."), _
            NewCommandParameter("outpoints", GME_PARAMETER_TYPE.TYPE_POINT, "The output nodes.", IsOutput:=True), _
            NewCommandParameter("outlines", GME_PARAMETER_TYPE.TYPE_LINE, "The output triangle sides.", IsOutput:=True))

        AddCommandDefinition("graph.leastcostpath", "Least cost path", "Graphs and networks", _
            "Finds the least cost path between two nodes of a graph file and reports its cost and nodes.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The graph file (XML, written by graph.generate)."), _
            NewCommandParameter("source", GME_PARAMETER_TYPE.TYPE_INTEGER, "The ID of the start node."), _
            NewCommandParameter("target", GME_PARAMETER_TYPE.TYPE_INTEGER, "The ID of the end node."), _
            NewCommandParameter("outpoints", GME_PARAMETER_TYPE.TYPE_POINT, "The output nodes.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("outlines", GME_PARAMETER_TYPE.TYPE_LINE, "The output edges.", IsOptional:=True, IsOutput:=True))

        AddCommandDefinition("graph.minimumspanningtree", "Minimum spanning tree", "Graphs and networks", _
            "Finds the minimum spanning tree of a graph file.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The graph file (XML, written by graph.generate)."), _
            NewCommandParameter("outpoints", GME_PARAMETER_TYPE.TYPE_POINT, "The output nodes.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("outlines", GME_PARAMETER_TYPE.TYPE_LINE, "The output edges.", IsOptional:=True, IsOutput:=True))

        AddCommandDefinition("hbrsf1", "Sample points around observed points", "Vector analysis", _
            "Copies the observed points (BUFFID 0, USED 1) to the output, then for each buffer distance adds n random points that lie within that distance of an observed point (BUFFID and BUFFDIST set, USED 0).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The observed points."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("buffers", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The buffer distances."), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of random points per buffer distance."))

        AddCommandDefinition("import.asciigrid", "Import an ASCII grid", "Rasters", _
            "Imports an ASCII grid text file (header ncols, nrows, xllcorner or xllcenter, yllcorner or yllcenter, cellsize and an optional NODATA_value, then one line per row) into a new raster.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The ASCII grid file."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("prj", GME_PARAMETER_TYPE.TYPE_FILE, "The projection file (.prj) of the grid."), _
            NewCommandParameter("pixeltype", GME_PARAMETER_TYPE.TYPE_LIST, "The pixel type (default DOUBLE); options: DOUBLE, FLOAT, LONG, SHORT, CHAR.", IsOptional:=True), _
            NewCommandParameter("delimiter", GME_PARAMETER_TYPE.TYPE_TEXT, "The character between the values (default a space).", IsOptional:=True))

        AddCommandDefinition("import.hadisst", "Import HadISST data", "Rasters", _
            "Imports the sea-surface-temperature rasters of the HadISST files in a folder into the output folder.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FOLDER, "The folder holding the HadISST files."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder for the rasters."))

        AddCommandDefinition("julian", "Julian day", "Tools", _
            "Reports the day of the year of a date.", _
            NewCommandParameter("date", GME_PARAMETER_TYPE.TYPE_TEXT, "The date."))

        AddCommandDefinition("juliaset", "Julia set raster", "Rasters", _
            "Writes a raster of the escape counts (times 10) of the Julia set of z -> z^2 + c.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("constant", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The constant c as c(real part, imaginary part) (default c(-0.7, -0.4)).", IsOptional:=True), _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_EXTENT, "The extent as c(xmin, xmax, ymin, ymax), limits between -2 and 2 (default the whole square).", IsOptional:=True), _
            NewCommandParameter("cellsize", GME_PARAMETER_TYPE.TYPE_REAL, "The cell size (default 0.0025).", IsOptional:=True))

        AddCommandDefinition("licensestatus", "Licence status", "Tools", _
            "Reports the status of the ESRI licence.")

        AddCommandDefinition("list.raster", "List rasters", "Rasters", _
            "Lists the raster datasets in a folder and stores their full paths (and optionally their names) as variables.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FOLDER, "The folder to search."), _
            NewCommandParameter("match", GME_PARAMETER_TYPE.TYPE_TEXT, "Only list datasets whose name matches this text.", IsOptional:=True), _
            NewCommandParameter("searchgdb", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Also search geodatabases (default FALSE).", IsOptional:=True), _
            NewCommandParameter("subfolders", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Also search the subfolders (default FALSE).", IsOptional:=True), _
            NewCommandParameter("print", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Print the list (default TRUE).", IsOptional:=True), _
            NewCommandParameter("variable", GME_PARAMETER_TYPE.TYPE_TEXT, "The variable that stores the full paths (default rasterlist).", IsOptional:=True), _
            NewCommandParameter("namevariable", GME_PARAMETER_TYPE.TYPE_TEXT, "A variable to store the dataset names in.", IsOptional:=True))

        AddCommandDefinition("list.vector", "List vector datasets", "Vector data", _
            "Lists the vector datasets in a folder and stores their full paths (and optionally their names) as variables.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FOLDER, "The folder to search."), _
            NewCommandParameter("match", GME_PARAMETER_TYPE.TYPE_TEXT, "Only list datasets whose name matches this text.", IsOptional:=True), _
            NewCommandParameter("type", GME_PARAMETER_TYPE.TYPE_LIST, "The geometry type to list (default ANY); options: ANY, POINT, POLYLINE, POLYGON.", IsOptional:=True), _
            NewCommandParameter("subfolders", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Also search the subfolders (default FALSE).", IsOptional:=True), _
            NewCommandParameter("print", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Print the list (default TRUE).", IsOptional:=True), _
            NewCommandParameter("variable", GME_PARAMETER_TYPE.TYPE_TEXT, "The variable that stores the full paths (default vectorlist).", IsOptional:=True), _
            NewCommandParameter("namevariable", GME_PARAMETER_TYPE.TYPE_TEXT, "A variable to store the dataset names in.", IsOptional:=True))

        AddCommandDefinition("ls", "List variables", "Tools", _
            "Lists the variables defined in this session and their values.")

        AddCommandDefinition("lts.genpaths", "Location time series to lines", "Movement", _
            "Writes the fixes of each agent in an Access table, in date order, as one line per agent or one line per step.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The Access database."), _
            NewCommandParameter("table", GME_PARAMETER_TYPE.TYPE_TEXT, "The table of fixes."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output lines.", IsOutput:=True), _
            NewCommandParameter("agentfield", GME_PARAMETER_TYPE.TYPE_TEXT, "The agent ID field (default AGENTID).", IsOptional:=True), _
            NewCommandParameter("datefield", GME_PARAMETER_TYPE.TYPE_TEXT, "The date field (default LOCDATE).", IsOptional:=True), _
            NewCommandParameter("xfield", GME_PARAMETER_TYPE.TYPE_TEXT, "The x-coordinate field (default X).", IsOptional:=True), _
            NewCommandParameter("yfield", GME_PARAMETER_TYPE.TYPE_TEXT, "The y-coordinate field (default Y).", IsOptional:=True), _
            NewCommandParameter("agentidisstring", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "The agent IDs are text (default FALSE).", IsOptional:=True), _
            NewCommandParameter("split", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "One line per step (default FALSE).", IsOptional:=True))

        AddCommandDefinition("lts.genpoints", "Location time series to points", "Movement", _
            "Writes the fixes of each agent in an Access table, in date order, as points with the agent ID and date.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The Access database."), _
            NewCommandParameter("table", GME_PARAMETER_TYPE.TYPE_TEXT, "The table of fixes."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output points.", IsOutput:=True), _
            NewCommandParameter("agentfield", GME_PARAMETER_TYPE.TYPE_TEXT, "The agent ID field (default AGENTID).", IsOptional:=True), _
            NewCommandParameter("datefield", GME_PARAMETER_TYPE.TYPE_TEXT, "The date field (default LOCDATE).", IsOptional:=True), _
            NewCommandParameter("xfield", GME_PARAMETER_TYPE.TYPE_TEXT, "The x-coordinate field (default X).", IsOptional:=True), _
            NewCommandParameter("yfield", GME_PARAMETER_TYPE.TYPE_TEXT, "The y-coordinate field (default Y).", IsOptional:=True), _
            NewCommandParameter("agentidisstring", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "The agent IDs are text (default FALSE).", IsOptional:=True))

        AddCommandDefinition("lts.import", "Import fixes", "Movement", _
            "Appends the fixes (agent, date and time, coordinates) of a table to a table of an Access database, made when missing.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TABLE, "The table of fixes.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The Access database (.mdb).", IsOutput:=True), _
            NewCommandParameter("table", GME_PARAMETER_TYPE.TYPE_TEXT, "The table in the database."), _
            NewCommandParameter("agentfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The agent ID field (default AGENTID).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("datefield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The date field (default DATE).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("timefield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A time of day field.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("xfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The x-coordinate field (default X).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("yfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The y-coordinate field (default Y).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("latlon", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "The coordinates are longitude and latitude, kept as LON/LAT and projected to X/Y (default FALSE).", IsOptional:=True), _
            NewCommandParameter("inprj", GME_PARAMETER_TYPE.TYPE_FILE, "The projection file of the input coordinates (with latlon).", IsOptional:=True), _
            NewCommandParameter("outprj", GME_PARAMETER_TYPE.TYPE_FILE, "The projection file of X/Y (with latlon).", IsOptional:=True), _
            NewCommandParameter("retain", GME_PARAMETER_TYPE.TYPE_TEXT, "Other fields to copy, as c(a, b, ...).", IsOptional:=True), _
            NewCommandParameter("agentidisstring", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Store text agent IDs as text (default FALSE).", IsOptional:=True))

        AddCommandDefinition("lts.movementparameters", "Movement parameters", "Movement", _
            "Fills the time intervals, step lengths, turn angles and movement rates of the fixes in an Access table, per agent in date order.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The Access database."), _
            NewCommandParameter("table", GME_PARAMETER_TYPE.TYPE_TEXT, "The table of fixes."))

        AddCommandDefinition("movement.pathmetrics", "Path metrics", "Movement", _
            "Writes the turn angle, step length, bearing and time interval between consecutive points of each path to fields of the points.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The path points.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique (numeric) ID field.", GetFields:=True), _
            NewCommandParameter("orderfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field giving the order of the points along a path.", GetFields:=True), _
            NewCommandParameter("groupfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field telling paths apart (default: one path).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("datetimefield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The date and time field (for time intervals).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("turnanglefield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The output turn angle field.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("steplengthfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The output step length field.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("bearingfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The output bearing field.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("timeintervalfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The output time interval field (seconds).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("radians", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Angles in radians (default FALSE, degrees).", IsOptional:=True))

        AddCommandDefinition("movement.simplecrw", "Correlated random walks", "Movement", _
            "Simulates correlated random walks from start points, drawing turn angles and step lengths from the given distributions, optionally kept inside a boundary polygon.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The start points.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field, copied to the output.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output points, one per step.", IsOutput:=True), _
            NewCommandParameter("outlines", GME_PARAMETER_TYPE.TYPE_LINE, "The output steps as lines.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("steps", GME_PARAMETER_TYPE.TYPE_TEXT, "The number of steps per path, or the field holding it."), _
            NewCommandParameter("iters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of paths per start point (default 1).", IsOptional:=True), _
            NewCommandParameter("tadistr", GME_PARAMETER_TYPE.TYPE_TEXT, "The turn angle distribution as c(distribution, parameters...): UNIFORM, NORMAL, GAMMA, WEIBULL, BETA, EXPONENTIAL, LOGNORMAL, CAUCHY, WRAPPEDCAUCHY ...."), _
            NewCommandParameter("sldistr", GME_PARAMETER_TYPE.TYPE_TEXT, "The step length distribution as c(distribution, parameters...): UNIFORM, NORMAL, GAMMA, WEIBULL, BETA, EXPONENTIAL, LOGNORMAL, CAUCHY, WRAPPEDCAUCHY ...."), _
            NewCommandParameter("radians", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Turn angles and bearings are in radians (default FALSE, degrees).", IsOptional:=True), _
            NewCommandParameter("bnd", GME_PARAMETER_TYPE.TYPE_POLYGON, "A boundary polygon the paths stay in.", IsOptional:=True))

        AddCommandDefinition("movement.ssfsamples", "Step selection samples", "Movement", _
            "For each observed step of a path, draws random steps from turn angle and step length distributions and writes them as lines (for step selection functions).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The path points.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field, copied to the output.", GetFields:=True), _
            NewCommandParameter("orderfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field giving the order of the points along the path.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output steps.", IsOutput:=True), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of random steps per observed step."), _
            NewCommandParameter("tadistr", GME_PARAMETER_TYPE.TYPE_TEXT, "The turn angle distribution as c(distribution, parameters...): UNIFORM, NORMAL, GAMMA, WEIBULL, BETA, EXPONENTIAL, LOGNORMAL, CAUCHY, WRAPPEDCAUCHY ...."), _
            NewCommandParameter("sldistr", GME_PARAMETER_TYPE.TYPE_TEXT, "The step length distribution as c(distribution, parameters...): UNIFORM, NORMAL, GAMMA, WEIBULL, BETA, EXPONENTIAL, LOGNORMAL, CAUCHY, WRAPPEDCAUCHY ...."), _
            NewCommandParameter("radians", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Turn angles and bearings are in radians (default FALSE, degrees).", IsOptional:=True), _
            NewCommandParameter("includeobserved", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the observed steps too (default FALSE).", IsOptional:=True))

        AddCommandDefinition("movement.ssfsim1", "Step selection simulation (model)", "Movement", _
            "Simulates paths inside a boundary, choosing each step among n candidates by a step selection model of raster terms read from a model file.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The start points.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field, copied to the output.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output points, one per step.", IsOutput:=True), _
            NewCommandParameter("outlines", GME_PARAMETER_TYPE.TYPE_LINE, "The output steps as lines.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("steps", GME_PARAMETER_TYPE.TYPE_TEXT, "The number of steps per path, or the field holding it."), _
            NewCommandParameter("iters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of paths per start point (default 1).", IsOptional:=True), _
            NewCommandParameter("tadistr", GME_PARAMETER_TYPE.TYPE_TEXT, "The turn angle distribution as c(distribution, parameters...): UNIFORM, NORMAL, GAMMA, WEIBULL, BETA, EXPONENTIAL, LOGNORMAL, CAUCHY, WRAPPEDCAUCHY ...."), _
            NewCommandParameter("sldistr", GME_PARAMETER_TYPE.TYPE_TEXT, "The step length distribution as c(distribution, parameters...): UNIFORM, NORMAL, GAMMA, WEIBULL, BETA, EXPONENTIAL, LOGNORMAL, CAUCHY, WRAPPEDCAUCHY ...."), _
            NewCommandParameter("radians", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Turn angles and bearings are in radians (default FALSE, degrees).", IsOptional:=True), _
            NewCommandParameter("bnd", GME_PARAMETER_TYPE.TYPE_POLYGON, "The boundary polygon the paths stay in."), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of candidate steps per step."), _
            NewCommandParameter("model", GME_PARAMETER_TYPE.TYPE_FILE, "The model file: lines of raster, coefficient, statistic, and INTERCEPT, value."), _
            NewCommandParameter("unscaled", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Use the model scores unscaled (default FALSE).", IsOptional:=True))

        AddCommandDefinition("movement.ssfsim2", "Step selection simulation (raster)", "Movement", _
            "Simulates paths inside a boundary, choosing each step among n candidates with probability proportional to a statistic of a raster along the step.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The start points.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field, copied to the output.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output points, one per step.", IsOutput:=True), _
            NewCommandParameter("outlines", GME_PARAMETER_TYPE.TYPE_LINE, "The output steps as lines.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("steps", GME_PARAMETER_TYPE.TYPE_TEXT, "The number of steps per path, or the field holding it."), _
            NewCommandParameter("iters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of paths per start point (default 1).", IsOptional:=True), _
            NewCommandParameter("tadistr", GME_PARAMETER_TYPE.TYPE_TEXT, "The turn angle distribution as c(distribution, parameters...): UNIFORM, NORMAL, GAMMA, WEIBULL, BETA, EXPONENTIAL, LOGNORMAL, CAUCHY, WRAPPEDCAUCHY ...."), _
            NewCommandParameter("sldistr", GME_PARAMETER_TYPE.TYPE_TEXT, "The step length distribution as c(distribution, parameters...): UNIFORM, NORMAL, GAMMA, WEIBULL, BETA, EXPONENTIAL, LOGNORMAL, CAUCHY, WRAPPEDCAUCHY ...."), _
            NewCommandParameter("radians", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Turn angles and bearings are in radians (default FALSE, degrees).", IsOptional:=True), _
            NewCommandParameter("bnd", GME_PARAMETER_TYPE.TYPE_POLYGON, "The boundary polygon the paths stay in."), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of candidate steps per step."), _
            NewCommandParameter("raster", GME_PARAMETER_TYPE.TYPE_RASTER, "The raster weighting the steps."), _
            NewCommandParameter("statistic", GME_PARAMETER_TYPE.TYPE_LIST, "The statistic of the raster along a step (default MEAN); options: MIN, MAX, MEAN, MED, SUM, START, END.", IsOptional:=True))

        AddCommandDefinition("network.grow", "Network service areas", "Graphs and networks", _
            "Finds the network lines within a maximum cost of each point and writes them to NTGROW_<id> shapefiles in the output folder.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The source points.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field.", GetFields:=True), _
            NewCommandParameter("network", GME_PARAMETER_TYPE.TYPE_TEXT, "The network dataset, as geodatabase.gdb!featuredataset!network."), _
            NewCommandParameter("impedance", GME_PARAMETER_TYPE.TYPE_TEXT, "The impedance attribute (a numeric field of the network's lines; else the line length)."), _
            NewCommandParameter("maxcost", GME_PARAMETER_TYPE.TYPE_REAL, "The maximum cost."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder.", IsOutput:=True), _
            NewCommandParameter("oneway", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Apply the Oneway restriction (default FALSE).", IsOptional:=True), _
            NewCommandParameter("hierarchy", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Use the hierarchy attribute (default FALSE).", IsOptional:=True))

        AddCommandDefinition("network.pathanalysis", "Network routes", "Graphs and networks", _
            "Finds the least cost route over a network dataset between the coordinate pairs of a table.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TABLE, "The table of coordinate pairs.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field.", GetFields:=True), _
            NewCommandParameter("fromx", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The start x field.", GetFields:=True), _
            NewCommandParameter("fromy", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The start y field.", GetFields:=True), _
            NewCommandParameter("tox", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The end x field.", GetFields:=True), _
            NewCommandParameter("toy", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The end y field.", GetFields:=True), _
            NewCommandParameter("network", GME_PARAMETER_TYPE.TYPE_TEXT, "The network dataset, as geodatabase.gdb!featuredataset!network."), _
            NewCommandParameter("impedance", GME_PARAMETER_TYPE.TYPE_TEXT, "The impedance attribute (a numeric field of the network's lines; else the line length)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output routes.", IsOutput:=True), _
            NewCommandParameter("log", GME_PARAMETER_TYPE.TYPE_FILE, "The log file of the pairs not solved.", IsOutput:=True), _
            NewCommandParameter("oneway", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Apply the Oneway restriction (default FALSE).", IsOptional:=True), _
            NewCommandParameter("hierarchy", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Use the hierarchy attribute (default FALSE).", IsOptional:=True))

        AddCommandDefinition("r.graphsettings", "R graph settings", "R statistics", _
            "Sets the labels and title of the next R graph, and the size, point size, colours and file type of all later ones.", _
            NewCommandParameter("xlab", GME_PARAMETER_TYPE.TYPE_TEXT, "The x axis label of the next graph.", IsOptional:=True), _
            NewCommandParameter("ylab", GME_PARAMETER_TYPE.TYPE_TEXT, "The y axis label of the next graph.", IsOptional:=True), _
            NewCommandParameter("main", GME_PARAMETER_TYPE.TYPE_TEXT, "The title of the next graph.", IsOptional:=True), _
            NewCommandParameter("width", GME_PARAMETER_TYPE.TYPE_INTEGER, "The graph width in pixels.", IsOptional:=True), _
            NewCommandParameter("height", GME_PARAMETER_TYPE.TYPE_INTEGER, "The graph height in pixels.", IsOptional:=True), _
            NewCommandParameter("pointsize", GME_PARAMETER_TYPE.TYPE_INTEGER, "The text point size.", IsOptional:=True), _
            NewCommandParameter("fillcol", GME_PARAMETER_TYPE.TYPE_TEXT, "The fill colour (an R colour name).", IsOptional:=True), _
            NewCommandParameter("linecol", GME_PARAMETER_TYPE.TYPE_TEXT, "The line colour (an R colour name).", IsOptional:=True), _
            NewCommandParameter("filetype", GME_PARAMETER_TYPE.TYPE_LIST, "The image file type (default png); options: png, jpg, bmp.", IsOptional:=True))

        AddCommandDefinition("r.hist", "Histogram (R)", "R statistics", _
            "Draws a histogram of a field through R.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field to plot.", GetFields:=True), _
            NewCommandParameter("breaks", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of breaks.", IsOptional:=True), _
            NewCommandParameter("freq", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Plot frequencies (TRUE, the default) or probabilities (FALSE).", IsOptional:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the features to use.", IsOptional:=True))

        AddCommandDefinition("r.loaddata", "Load data into R", "R statistics", _
            "Copies the values of one or more fields into R, one R vector per field.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("fields", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field(s) to load.", GetFields:=True, MultiChoice:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the features to use.", IsOptional:=True))

        AddCommandDefinition("r.ls", "List R objects", "R statistics", _
            "Lists the objects in the R session.")

        AddCommandDefinition("r.plotxy", "XY scatter plot (R)", "R statistics", _
            "Draws an XY scatter plot of two fields through R.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("xfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field for the x axis.", GetFields:=True), _
            NewCommandParameter("yfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field for the y axis.", GetFields:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the features to use.", IsOptional:=True))

        AddCommandDefinition("r.setpath", "Set the R path", "R statistics", _
            "Sets the folder of the R installation (the folder that holds Rscript.exe).", _
            NewCommandParameter("path", GME_PARAMETER_TYPE.TYPE_FOLDER, "The folder that holds Rscript.exe."))

        AddCommandDefinition("r.writedatatofield", "Write R data to a field", "R statistics", _
            "Writes an R vector into a new field of a feature data source, matching each feature to an element of the vector by unique ID.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FEATURE, "The feature data source to add the field to.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the features.", GetFields:=True), _
            NewCommandParameter("datafield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The name of the new field.", IsOutput:=True), _
            NewCommandParameter("fieldtype", GME_PARAMETER_TYPE.TYPE_LIST, "The type of the new field; options: STRING, LONG, SHORT, DOUBLE."), _
            NewCommandParameter("ruid", GME_PARAMETER_TYPE.TYPE_TEXT, "The R vector of unique IDs."), _
            NewCommandParameter("rvector", GME_PARAMETER_TYPE.TYPE_TEXT, "The R vector of data values, in the same order as the IDs."))

        AddCommandDefinition("r.writedatatoraster", "Write an R matrix to a raster", "R statistics", _
            "Writes an R numeric matrix to a new single-band raster, placed like a reference raster or by its lower-left corner, cell size and projection.", _
            NewCommandParameter("rmatrix", GME_PARAMETER_TYPE.TYPE_TEXT, "The R matrix."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("reference", GME_PARAMETER_TYPE.TYPE_RASTER, "A raster whose position, cell size and projection the output takes.", IsOptional:=True), _
            NewCommandParameter("prj", GME_PARAMETER_TYPE.TYPE_FILE, "A projection file (.prj) for the output.", IsOptional:=True), _
            NewCommandParameter("llx", GME_PARAMETER_TYPE.TYPE_REAL, "The x coordinate of the lower-left corner.", IsOptional:=True), _
            NewCommandParameter("lly", GME_PARAMETER_TYPE.TYPE_REAL, "The y coordinate of the lower-left corner.", IsOptional:=True), _
            NewCommandParameter("cellsize", GME_PARAMETER_TYPE.TYPE_REAL, "The cell size.", IsOptional:=True), _
            NewCommandParameter("pixeltype", GME_PARAMETER_TYPE.TYPE_LIST, "The pixel type (default double); options: double, float, long, short.", IsOptional:=True))

        AddCommandDefinition("raster.combinethematic", "Combine two thematic rasters", "Rasters", _
            "Writes a raster whose cells hold a code for each pair of classes of two integer rasters; its attribute table lists the classes of each code (RASTER1, RASTER2).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The first integer raster."), _
            NewCommandParameter("in2", GME_PARAMETER_TYPE.TYPE_RASTER, "The second integer raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("cellsize", GME_PARAMETER_TYPE.TYPE_REAL, "The output cell size (default the finer of the two).", IsOptional:=True), _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_EXTENT, "The output extent as c(xmin, xmax, ymin, ymax) (default the overlap of the two).", IsOptional:=True))

        AddCommandDefinition("raster.create", "Create a raster", "Rasters", _
            "Creates a new empty single-band raster over an extent.", _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_EXTENT, "The extent: a raster or vector dataset, or c(xmin, xmax, ymin, ymax)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("cellsize", GME_PARAMETER_TYPE.TYPE_REAL, "The cell size."), _
            NewCommandParameter("pixeltype", GME_PARAMETER_TYPE.TYPE_LIST, "The pixel type (default LONG); options: LONG, SHORT, DOUBLE, FLOAT, ULONG, USHORT, CHAR, UCHAR, U1, U2, U4.", IsOptional:=True), _
            NewCommandParameter("prj", GME_PARAMETER_TYPE.TYPE_FILE, "A projection file (.prj) for the output.", IsOptional:=True))

        AddCommandDefinition("raster.mergepolygons", "Merge polygons into a raster", "Rasters", _
            "Burns polygons into an existing raster: cells whose centres lie in a polygon are combined with its field value (1 without a field); NoData cells take the value itself.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("raster", GME_PARAMETER_TYPE.TYPE_RASTER, "The raster to update (in the output folder)."), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field whose values are burned in.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("operation", GME_PARAMETER_TYPE.TYPE_LIST, "How a value is combined with the cell (default OVERWRITE); options: OVERWRITE, ADD, SUBTRACT, MULTIPLY, DIVIDE.", IsOptional:=True))

        AddCommandDefinition("raster.shift", "Shift a raster", "Rasters", _
            "Writes a copy of a raster with its origin moved by a distance in x and in y.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("x", GME_PARAMETER_TYPE.TYPE_REAL, "The shift in x (map units).", IsOptional:=True), _
            NewCommandParameter("y", GME_PARAMETER_TYPE.TYPE_REAL, "The shift in y (map units).", IsOptional:=True))

        AddCommandDefinition("reclassify", "Reclassify a raster", "Rasters", _
            "Reclassifies a raster by a recode file: one line per range, from, to and the new value (NODATA for NoData); values no range covers become NoData.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("file", GME_PARAMETER_TYPE.TYPE_FILE, "The recode file."), _
            NewCommandParameter("real", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write real-number cells (double in an .img, else float; default FALSE).", IsOptional:=True))

        AddCommandDefinition("reclassifyrecords", "Reclassify records", "Vector data", _
            "Sets a field from rules in a text file, one per line: a where clause, then ->, then the value given to the records it selects. Records no rule selects get -999 (blank for text).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TABLE, "The input table or feature data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field to set.", IsOutput:=True), _
            NewCommandParameter("type", GME_PARAMETER_TYPE.TYPE_LIST, "The field type (default SHORT); options: SHORT, LONG, FLOAT, DOUBLE, STRING, DATE.", IsOptional:=True), _
            NewCommandParameter("file", GME_PARAMETER_TYPE.TYPE_FILE, "The rules file."), _
            NewCommandParameter("update", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Overwrite the values of a field that already exists (default FALSE).", IsOptional:=True))

        AddCommandDefinition("reproject.raster", "Reproject a raster", "Rasters", _
            "Reprojects a raster into the coordinate system of a projection file.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("prj", GME_PARAMETER_TYPE.TYPE_FILE, "The projection file (.prj) of the output."))

        AddCommandDefinition("run", "Run a script", "Tools", _
            "Runs the commands in a script file. Lines starting with # are comments.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The script file."))

        AddCommandDefinition("sample.empirical", "Sample an empirical distribution", "Files", _
            "Draws values from an empirical distribution and writes them to a new text file.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FILE, "The distribution file: one line per bin, holding its minimum, maximum and probability."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output text file (must not exist).", IsOutput:=True), _
            NewCommandParameter("sample", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of values to draw."))

        AddCommandDefinition("save", "Save the log", "Tools", _
            "Moves the session log to a new folder.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The new log folder."))

        AddCommandDefinition("setparameter", "Set program options", "Tools", _
            "Sets program options: interpret-only mode, debug modes and the maximum number of attempts.", _
            NewCommandParameter("interpretonly", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Only interpret commands, without running them.", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Show errors in debug mode.", IsOptional:=True), _
            NewCommandParameter("debugr", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Debug mode for R.", IsOptional:=True), _
            NewCommandParameter("maxattempts", GME_PARAMETER_TYPE.TYPE_INTEGER, "The maximum number of attempts.", IsOptional:=True))

        AddCommandDefinition("setspatialreference", "Set the spatial reference", "Tools", _
            "Sets the default spatial reference from a vector dataset, a raster or a projection file; the last one given wins.", _
            NewCommandParameter("vector", GME_PARAMETER_TYPE.TYPE_FEATURE, "A vector dataset.", IsOptional:=True), _
            NewCommandParameter("raster", GME_PARAMETER_TYPE.TYPE_RASTER, "A raster.", IsOptional:=True), _
            NewCommandParameter("prj", GME_PARAMETER_TYPE.TYPE_FILE, "A projection file (.prj).", IsOptional:=True))

        AddCommandDefinition("setwd", "Set working folders", "Tools", _
            "Sets the input and/or output working folders; a folder that does not exist is created.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FOLDER, "The input working folder.", IsOptional:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output working folder.", IsOptional:=True), _
            NewCommandParameter("all", GME_PARAMETER_TYPE.TYPE_FOLDER, "One folder for both input and output.", IsOptional:=True))

        AddCommandDefinition("simrabies1", "Rabies simulation (parameter space)", "Epidemics and simulations", _
            "Runs the stochastic multi-village rabies model over a sampled range of transmission constants.", _
            NewCommandParameter("infile", GME_PARAMETER_TYPE.TYPE_FILE, "The migration network binary file."), _
            NewCommandParameter("occfile", GME_PARAMETER_TYPE.TYPE_FILE, "The cell occupancy file."), _
            NewCommandParameter("iters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulation runs (default 10).", IsOptional:=True), _
            NewCommandParameter("dur", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each run."), _
            NewCommandParameter("rdd", GME_PARAMETER_TYPE.TYPE_REAL, "The disease induced death rate."), _
            NewCommandParameter("rd", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("rei", GME_PARAMETER_TYPE.TYPE_REAL, "The exposed to infectious rate."), _
            NewCommandParameter("kmin", GME_PARAMETER_TYPE.TYPE_REAL, "The minimum transmission constant."), _
            NewCommandParameter("kmax", GME_PARAMETER_TYPE.TYPE_REAL, "The maximum transmission constant."), _
            NewCommandParameter("rtc1min", GME_PARAMETER_TYPE.TYPE_REAL, "The minimum spread parameter."), _
            NewCommandParameter("rtc1max", GME_PARAMETER_TYPE.TYPE_REAL, "The maximum spread parameter."), _
            NewCommandParameter("tcprop", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of the restraint zone for the influence of the DSR on transmission (default 0.7).", IsOptional:=True), _
            NewCommandParameter("tctime", GME_PARAMETER_TYPE.TYPE_REAL, "The time of the influence of the DSR on transmission."), _
            NewCommandParameter("outfolder", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder."), _
            NewCommandParameter("outprefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output files."), _
            NewCommandParameter("divisions", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of divisions of the parameter ranges (default 10).", IsOptional:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_INTEGER, "The summary time interval."), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True))

        AddCommandDefinition("simrabies2", "Simple SEIR+V rabies model", "Epidemics and simulations", _
            "Runs the simple SEIR+V model and writes its results to a file.", _
            NewCommandParameter("outfile", GME_PARAMETER_TYPE.TYPE_FILE, "The output file.", IsOutput:=True), _
            NewCommandParameter("iters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of iterations (default 10).", IsOptional:=True), _
            NewCommandParameter("nS", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles."), _
            NewCommandParameter("nE", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed."), _
            NewCommandParameter("nI", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious."), _
            NewCommandParameter("rdd", GME_PARAMETER_TYPE.TYPE_REAL, "The disease induced death rate."), _
            NewCommandParameter("rei", GME_PARAMETER_TYPE.TYPE_REAL, "The exposed to infectious rate."), _
            NewCommandParameter("rse", GME_PARAMETER_TYPE.TYPE_REAL, "The susceptible to exposed rate."))

        AddCommandDefinition("simulation.levinsspatial", "Spatial Levins patch occupancy simulation", "Epidemics and simulations", _
            "Simulates colonisation and extinction of the patches of a point feature class (also simulate.levinsspatial) and writes popdata.csv (occupancy per patch and time step), extinctiontimes.csv and meanoccupancy.csv into the output folder.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input patch point feature data source.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the patches.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (created if needed).", IsOutput:=True), _
            NewCommandParameter("size", GME_PARAMETER_TYPE.TYPE_INTEGER, "The size of every patch.", IsOptional:=True), _
            NewCommandParameter("sizefield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field holding the size of each patch (instead of size).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("zetaem", GME_PARAMETER_TYPE.TYPE_REAL, "The exponent of the source patch size in colonisation."), _
            NewCommandParameter("zetaim", GME_PARAMETER_TYPE.TYPE_REAL, "The exponent of the target patch size in colonisation."), _
            NewCommandParameter("zetaex", GME_PARAMETER_TYPE.TYPE_REAL, "The exponent of the patch size in extinction."), _
            NewCommandParameter("kappa", GME_PARAMETER_TYPE.TYPE_REAL, "The distance decay of the dispersal kernel exp(-kappa * distance)."), _
            NewCommandParameter("erate", GME_PARAMETER_TYPE.TYPE_REAL, "The extinction rate."), _
            NewCommandParameter("crate", GME_PARAMETER_TYPE.TYPE_REAL, "The colonisation rate."), _
            NewCommandParameter("initocc", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of patches occupied at the start (drawn at random in R)."), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of the burn-in before the recorded run (default 0).", IsOptional:=True), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The summary time interval."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True))

        AddCommandDefinition("simulation.metapopdy", "Metapopulation dynamics simulation", "Epidemics and simulations", _
            "Simulates births, deaths and emigration between the populations of a point feature class (also simulate.metapopdy); logistic when k or kfield is given. Writes popdata.csv and extinctiontimes.csv into the output folder and plots the total population.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input population point feature data source.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the populations.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (created if needed).", IsOutput:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The per capita birth rate of every population.", IsOptional:=True), _
            NewCommandParameter("birthfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field holding each population's birth rate (instead of birth).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The per capita death rate of every population.", IsOptional:=True), _
            NewCommandParameter("deathfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field holding each population's death rate (instead of death).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("emigration", GME_PARAMETER_TYPE.TYPE_REAL, "The per capita emigration rate of every population.", IsOptional:=True), _
            NewCommandParameter("emigrationfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field holding each population's emigration rate (instead of emigration).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("n0", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial size of every population.", IsOptional:=True), _
            NewCommandParameter("n0field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field holding each population's initial size (instead of n0).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("k", GME_PARAMETER_TYPE.TYPE_REAL, "The carrying capacity of every population (logistic model).", IsOptional:=True), _
            NewCommandParameter("kfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field holding each population's carrying capacity (logistic model).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("alpha", GME_PARAMETER_TYPE.TYPE_REAL, "The distance decay of the dispersal kernel exp(-alpha * distance)."), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The summary time interval."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True))

        AddCommandDefinition("simulation.popdy", "Population dynamics simulation", "Epidemics and simulations", _
            "Simulates births and deaths in one population (also simulate.popdy); logistic when k is given. Writes popdata.csv and extinctiontimes.csv into the output folder and plots them.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (created if needed).", IsOutput:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The per capita birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The per capita death rate."), _
            NewCommandParameter("k", GME_PARAMETER_TYPE.TYPE_REAL, "The carrying capacity (logistic model).", IsOptional:=True), _
            NewCommandParameter("n0", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial population size."), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The summary time interval."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True))

        AddCommandDefinition("spom", "Stochastic patch occupancy model", "Epidemics and simulations", _
            "Simulates extinction and colonisation events over the patches of a point feature class and writes occupancy.csv (the state of every patch after each event) and debug.csv (the rates before each event) into the output folder.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input patch point feature data source.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique (integer) ID field of the patches.", GetFields:=True), _
            NewCommandParameter("sizefield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field holding the size of each patch.", GetFields:=True), _
            NewCommandParameter("occfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field holding the initial occupancy (above 0 is occupied).", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (created if needed).", IsOutput:=True), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of the simulation."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("zetaem", GME_PARAMETER_TYPE.TYPE_REAL, "The exponent of the patch size in emigration (default 1).", IsOptional:=True), _
            NewCommandParameter("zetaim", GME_PARAMETER_TYPE.TYPE_REAL, "The exponent of the patch size in immigration (default 1).", IsOptional:=True), _
            NewCommandParameter("zetaex", GME_PARAMETER_TYPE.TYPE_REAL, "The exponent of the patch size in extinction (default 1).", IsOptional:=True), _
            NewCommandParameter("erate", GME_PARAMETER_TYPE.TYPE_REAL, "The extinction rate (default 1).", IsOptional:=True), _
            NewCommandParameter("crate", GME_PARAMETER_TYPE.TYPE_REAL, "The colonisation rate (default 1).", IsOptional:=True), _
            NewCommandParameter("extrate", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of colonisation from outside the patches (default 2).", IsOptional:=True), _
            NewCommandParameter("alpha", GME_PARAMETER_TYPE.TYPE_REAL, "The distance scale of the dispersal kernel exp(-distance / alpha) (default 50000).", IsOptional:=True))

        AddCommandDefinition("splitdataset", "Split a dataset by value", "Vector data", _
            "Writes one feature data source per unique value of a field, holding the features with that value, named by a prefix followed by the value.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field whose values split the data.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder or geodatabase.", IsOutput:=True), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "A prefix for the output names.", IsOptional:=True))

        AddCommandDefinition("timer", "Timer", "Tools", _
            "Switches the report of each command's processing time on or off.", _
            NewCommandParameter("on", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "TRUE to switch the timer on, FALSE to switch it off."))

        AddCommandDefinition("uniquevalues", "Unique values", "Vector data", _
            "Lists the unique values of a field, one per line or as an R vector, and stores them as a variable.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field.", GetFields:=True), _
            NewCommandParameter("rformat", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the values as an R vector (default FALSE).", IsOptional:=True), _
            NewCommandParameter("variablename", GME_PARAMETER_TYPE.TYPE_TEXT, "The variable to store the values in (default uniquevalues).", IsOptional:=True), _
            NewCommandParameter("minimumrecords", GME_PARAMETER_TYPE.TYPE_INTEGER, "Only list values held by at least this many records.", IsOptional:=True))

        CreateCategoryList()

    End Sub

    ''' <summary>
    ''' Adds one enabled command to the end of G_CommandArray, with its parameters in the order
    ''' given.
    ''' </summary>
    Private Sub AddCommandDefinition(ByVal sName As String, ByVal sTitle As String, ByVal sCategory As String, _
        ByVal sDescription As String, ByVal ParamArray Params() As UICommandParameter)

        Dim Cmd As New UICommandDefinition(G_GUI_CMDFRM.CommandInterpreter)
        Cmd.Name = sName
        Cmd.Title = sTitle
        Cmd.Category = sCategory
        Cmd.ShortDescription = sDescription
        Cmd.EnabledInGUI = True
        For i As Integer = 0 To Params.GetUpperBound(0)
            Cmd.AddParameter(Params(i))
        Next i

        If G_CommandArray Is Nothing Then
            ReDim G_CommandArray(0)
        Else
            ReDim Preserve G_CommandArray(G_CommandArray.GetUpperBound(0) + 1)
        End If
        G_CommandArray(G_CommandArray.GetUpperBound(0)) = Cmd

    End Sub

    ''' <summary>
    ''' IsOutput marks a dataset, file or field the command creates. GetFields links a dataset and
    ''' its field parameters, so that the fields of the chosen dataset are offered.
    ''' </summary>
    Private Function NewCommandParameter(ByVal sName As String, ByVal ParamType As GME_PARAMETER_TYPE, ByVal sDescription As String, _
        Optional ByVal IsOptional As Boolean = False, Optional ByVal IsOutput As Boolean = False, _
        Optional ByVal GetFields As Boolean = False, Optional ByVal MultiChoice As Boolean = False) As UICommandParameter

        Dim Param As New UICommandParameter
        Param.Name = sName
        Param.ParameterType = ParamType
        Param.Description = sDescription
        Param.OptionalParameter = IsOptional
        Param.InputParameter = Not IsOutput
        Param.OptionGetFields1 = GetFields
        Param.OptionFieldMultichoice = MultiChoice
        Return Param

    End Function

End Module
End Namespace
