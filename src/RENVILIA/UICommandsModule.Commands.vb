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

        AddCommandDefinition("cliprasterbypolys", "Clip a raster by each polygon", "Rasters", _
            "Clips a raster by each polygon of a polygon data source: one raster per polygon, named by a prefix and the polygon's unique ID, with the cells outside the polygon set to NoData.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("clip", GME_PARAMETER_TYPE.TYPE_POLYGON, "The clipping polygons.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The field holding each polygon's unique ID.", GetFields:=True), _
            NewCommandParameter("outfolder", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder.", IsOutput:=True), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output raster names.", IsOptional:=True), _
            NewCommandParameter("format", GME_PARAMETER_TYPE.TYPE_LIST, "The output format (default IMG); options: IMG, TIFF, GRID.", IsOptional:=True))

        AddCommandDefinition("contour", "Contour lines", "Rasters", _
            "Writes the contour lines of a raster at every multiple of an interval above a base value, each with its level in the CONTOUR field.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The contour interval."), _
            NewCommandParameter("base", GME_PARAMETER_TYPE.TYPE_REAL, "The value the levels are counted from (default 0).", IsOptional:=True))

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

        AddCommandDefinition("extractedge", "Extract the edges between cell values", "Rasters", _
            "Writes each cell side between cells of different value of an integer raster as a line, with the two values in EDGE1 (the smaller) and EDGE2 and both in EDGE.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input integer raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("band", GME_PARAMETER_TYPE.TYPE_INTEGER, "The band (default 1).", IsOptional:=True))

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

        AddCommandDefinition("generalizeregions", "Generalize regions", "Rasters", _
            "Merges the regions of a region group raster (see regiongroup) that hold fewer than a number of cells into their largest neighbouring region, and writes each cell's region value.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The region group raster."), _
            NewCommandParameter("table", GME_PARAMETER_TYPE.TYPE_TABLE, "The region group table (REGIONID, CELLVAL, CELLCNT)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("mincells", GME_PARAMETER_TYPE.TYPE_INTEGER, "The minimum number of cells of a region."), _
            NewCommandParameter("eightneighbours", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Count diagonal neighbours too (default TRUE).", IsOptional:=True))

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

        AddCommandDefinition("import.hdfaster", "Import an ASTER scene", "Rasters", _
            "Imports an ASTER scene from two HDF files dumped as text into a nine-band raster, and rectifies it into a second raster named after it with an r.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TEXT, "The two input files, as c(file with bands 1 to 3N, file with bands 4 to 9)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True))

        AddCommandDefinition("isectlinerst", "Intersect lines with a raster", "Rasters", _
            "Writes statistics of the raster cells each line crosses to fields of the line: the length-weighted mean (LWM), MIN, MAX, and the first and last cell values (BEG, END); or, for a thematic raster, the length in each cell value.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_LINE, "The input polyline data source."), _
            NewCommandParameter("raster", GME_PARAMETER_TYPE.TYPE_RASTER, "The raster."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "A prefix for the new field names.", IsOptional:=True), _
            NewCommandParameter("thematic", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Treat the raster as thematic: one field per cell value, V plus the value (default FALSE).", IsOptional:=True), _
            NewCommandParameter("proportion", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "With thematic, write shares of the line length (default FALSE).", IsOptional:=True))

        AddCommandDefinition("isectpntrst", "Intersect points with a raster", "Rasters", _
            "Writes the raster cell value under each point to a field (one field per band, named with B and the band number, when the raster has several).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source.", GetFields:=True), _
            NewCommandParameter("raster", GME_PARAMETER_TYPE.TYPE_RASTER, "The raster."), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field to write.", IsOutput:=True), _
            NewCommandParameter("update", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Overwrite the values of a field that already exists (default FALSE).", IsOptional:=True))

        AddCommandDefinition("isectpolyrst", "Intersect polygons with a raster", "Rasters", _
            "Writes statistics of the raster cells whose centres lie in each polygon to fields of the polygon (MN, MIN, MAX, STD, CNT, SUM, MED, QLOW, QUPP), or, for a thematic raster, the cell count of each value and VSUM.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source."), _
            NewCommandParameter("raster", GME_PARAMETER_TYPE.TYPE_RASTER, "The raster."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "A prefix for the new field names (up to 6 characters for shapefiles).", IsOptional:=True), _
            NewCommandParameter("metrics", GME_PARAMETER_TYPE.TYPE_TEXT, "Only these statistics, one name or c(...): MEAN, MIN, MAX, SD, COUNT, SUM, MEDIAN, QUANTILES, QLOW, QUPP.", IsOptional:=True), _
            NewCommandParameter("quantiles", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Calculate the median and quantiles (default TRUE).", IsOptional:=True), _
            NewCommandParameter("thematic", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Treat the raster as thematic: one field per cell value, V plus the value (default FALSE).", IsOptional:=True), _
            NewCommandParameter("proportion", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "With thematic, write shares of the polygon's cell count (default FALSE).", IsOptional:=True), _
            NewCommandParameter("partial", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Include polygons that lie only partly over the raster (default FALSE).", IsOptional:=True), _
            NewCommandParameter("membership", GME_PARAMETER_TYPE.TYPE_POINT, "Point data to receive the centres of the cells counted, with the polygon's OID in TMREFOID.", IsOptional:=True, IsOutput:=True))

        AddCommandDefinition("isopleth", "Isopleths of a density raster", "Rasters", _
            "Writes the isopleths of a density raster: for each proportion, the contour at the highest density whose cells at or above it hold at least that proportion of the raster's total, with the proportion in the ISOPLETH field.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input density raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("quantiles", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The proportions of the total (greater than 0, at most 1), one value or c(...)."))

        AddCommandDefinition("julian", "Julian day", "Tools", _
            "Reports the day of the year of a date.", _
            NewCommandParameter("date", GME_PARAMETER_TYPE.TYPE_TEXT, "The date."))

        AddCommandDefinition("juliaset", "Julia set raster", "Rasters", _
            "Writes a raster of the escape counts (times 10) of the Julia set of z -> z^2 + c.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("constant", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The constant c as c(real part, imaginary part) (default c(-0.7, -0.4)).", IsOptional:=True), _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_EXTENT, "The extent as c(xmin, xmax, ymin, ymax), limits between -2 and 2 (default the whole square).", IsOptional:=True), _
            NewCommandParameter("cellsize", GME_PARAMETER_TYPE.TYPE_REAL, "The cell size (default 0.0025).", IsOptional:=True))

        AddCommandDefinition("kde", "Kernel density estimate", "Rasters", _
            "Writes a kernel density estimate of points to a raster. The bandwidth is given or estimated in R (package ks).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("cellsize", GME_PARAMETER_TYPE.TYPE_REAL, "The cell size."), _
            NewCommandParameter("bandwidth", GME_PARAMETER_TYPE.TYPE_TEXT, "c(variance x, variance y, covariance), or an estimator: PLUGIN, LSCV, BCV, BCV2, SCV, CVH."), _
            NewCommandParameter("kernel", GME_PARAMETER_TYPE.TYPE_LIST, "The kernel (default GAUSSIAN); options: GAUSSIAN, QUARTIC, UNIFORM.", IsOptional:=True), _
            NewCommandParameter("weightfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field of point weights.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("scalingfactor", GME_PARAMETER_TYPE.TYPE_REAL, "The factor the densities are multiplied by (default 1000000).", IsOptional:=True), _
            NewCommandParameter("normalize", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Divide by the number of points (default TRUE).", IsOptional:=True), _
            NewCommandParameter("edgeinflation", GME_PARAMETER_TYPE.TYPE_REAL, "A distance to widen the raster by on every side (default 0).", IsOptional:=True))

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

        AddCommandDefinition("neighbourhoodstatistics", "Neighbourhood statistics", "Rasters", _
            "Computes statistics of a raster over a circle around each cell and writes each statistic asked for to its own raster.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("radius", GME_PARAMETER_TYPE.TYPE_REAL, "The radius of the circle, in map units (at least one cell)."), _
            NewCommandParameter("sum", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster of the sums.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("min", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster of the minima.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("max", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster of the maxima.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("mean", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster of the means.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("sd", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster of the standard deviations.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("median", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster of the medians.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("band", GME_PARAMETER_TYPE.TYPE_INTEGER, "The band (default 1).", IsOptional:=True), _
            NewCommandParameter("edges", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Also compute the cells nearer the raster edge than the radius (default TRUE).", IsOptional:=True))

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

        AddCommandDefinition("raster.profile", "Raster profile", "Rasters", _
            "Plots through R the values of every band of a raster along one row or column, and can save them as the R object rasterprofile.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("row", GME_PARAMETER_TYPE.TYPE_INTEGER, "The row, counted from 1 at the top.", IsOptional:=True), _
            NewCommandParameter("column", GME_PARAMETER_TYPE.TYPE_INTEGER, "The column, counted from 1 at the left.", IsOptional:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "A file to save rasterprofile to (R's save).", IsOptional:=True, IsOutput:=True))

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

        AddCommandDefinition("regiongroup", "Region group", "Rasters", _
            "Groups the touching cells of equal value of a raster into numbered regions, and writes a summary table (REGIONID, CELLVAL, CELLCNT, and AREA) beside the output as a DBF of its name.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input integer raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output region raster.", IsOutput:=True), _
            NewCommandParameter("band", GME_PARAMETER_TYPE.TYPE_INTEGER, "The band (default 1).", IsOptional:=True), _
            NewCommandParameter("eightneighbours", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Join cells that touch diagonally too (default TRUE).", IsOptional:=True), _
            NewCommandParameter("area", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Add the AREA of each region to the table (default FALSE).", IsOptional:=True))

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

        AddCommandDefinition("simulation.gridspread", "Grid spread simulation", "Rasters", _
            "Simulates events that start at random cells and spread to neighbouring cells, and writes rasters of the cell states (1 never active, 2 active, 3 expired) and summary tables.", _
            NewCommandParameter("spread", GME_PARAMETER_TYPE.TYPE_RASTER, "The raster of spread probabilities."), _
            NewCommandParameter("susceptibility", GME_PARAMETER_TYPE.TYPE_RASTER, "The raster of susceptibilities (the probability that an event takes)."), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps of each run."), _
            NewCommandParameter("erate", GME_PARAMETER_TYPE.TYPE_REAL, "The event rate."), _
            NewCommandParameter("outfolder", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder.", IsOutput:=True), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output names.", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of runs (default 1).", IsOptional:=True), _
            NewCommandParameter("eventduration", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps an event lasts.", IsOptional:=True), _
            NewCommandParameter("spreadconstant", GME_PARAMETER_TYPE.TYPE_REAL, "The factor of the spread probabilities, above 0 and at most 1 (default 1).", IsOptional:=True), _
            NewCommandParameter("susceptibilityconstant", GME_PARAMETER_TYPE.TYPE_REAL, "The factor of the susceptibilities, above 0 and at most 1 (default 1).", IsOptional:=True), _
            NewCommandParameter("force", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Force an event in the first time step (default FALSE).", IsOptional:=True), _
            NewCommandParameter("binary", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Take the spread raster as yes/no and spread with the constant alone (default FALSE).", IsOptional:=True), _
            NewCommandParameter("writefrequency", GME_PARAMETER_TYPE.TYPE_INTEGER, "Write the state rasters every this many time steps (default 0: at the end only).", IsOptional:=True))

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
