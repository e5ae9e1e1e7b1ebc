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

        AddCommandDefinition("buffer", "Buffer features", "Vector analysis", _
            "Writes a buffer polygon around every feature, at a constant distance or at the distance held in a field.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("dist", GME_PARAMETER_TYPE.TYPE_TEXT, "The buffer distance: a number, or the name of the field that holds each feature's distance."), _
            NewCommandParameter("lengthunits", GME_PARAMETER_TYPE.TYPE_TEXT, "Convert the distance, as c(from, to); units: METERS, FEET, KILOMETERS, MILES.", IsOptional:=True), _
            NewCommandParameter("donut", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "For polygons, keep only the ring between the buffer and the polygon (default FALSE).", IsOptional:=True), _
            NewCommandParameter("copyfields", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Copy the attribute fields (default FALSE).", IsOptional:=True))

        AddCommandDefinition("calc.sharedborders", "Shared borders of polygons", "Vector analysis", _
            "Writes a line along the border of each pair of neighbouring polygons, with its length (LENGTH) and the IDs of both polygons (SRCUID, NEIGHUID).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The integer unique ID field of the polygons.", GetFields:=True), _
            NewCommandParameter("tolerance", GME_PARAMETER_TYPE.TYPE_REAL, "Polygons within this distance count as neighbours (default 0: touching).", IsOptional:=True))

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

        AddCommandDefinition("convert.linestopoints", "Convert lines to points", "Vector data", _
            "Writes one point per vertex of each polyline; every point carries the line's unique ID.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_LINE, "The input polyline data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the lines, copied to the points.", GetFields:=True))

        AddCommandDefinition("convert.pointstolines", "Convert points to lines", "Vector data", _
            "Joins the points that share a unique ID, in the order of a numeric field, into one polyline per ID or into two-point segments.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The field whose values group the points into lines.", GetFields:=True), _
            NewCommandParameter("orderfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The numeric field that orders the points of a line.", GetFields:=True), _
            NewCommandParameter("split", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write each pair of consecutive points as a segment of its own (default FALSE).", IsOptional:=True))

        AddCommandDefinition("convert.pointstopolygons", "Convert points to polygons", "Vector data", _
            "Builds one polygon per unique ID from the points that share it, taking them as vertices in the order of a numeric field.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The field whose values group the points into polygons.", GetFields:=True), _
            NewCommandParameter("orderfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The numeric field that orders the vertices of a polygon.", GetFields:=True))

        AddCommandDefinition("convert.polygonstolines", "Convert polygons to lines", "Vector data", _
            "Writes the boundary of each polygon as a polyline that carries the polygon's unique ID.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons, copied to the lines.", GetFields:=True))

        AddCommandDefinition("convert.polygonstopoints", "Convert polygons to points", "Vector data", _
            "Writes every vertex of each polygon as a point that carries the polygon's unique ID.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons, copied to the points.", GetFields:=True))

        AddCommandDefinition("convert.tabletolines", "Convert a table to lines", "Vector data", _
            "Makes one straight line per table row, from the from x, y coordinates to the to x, y coordinates, with the row's unique ID.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_TABLE, "The input table.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the rows, copied to the lines.", GetFields:=True), _
            NewCommandParameter("fromxfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field of the start x coordinates.", GetFields:=True), _
            NewCommandParameter("fromyfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field of the start y coordinates.", GetFields:=True), _
            NewCommandParameter("toxfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field of the end x coordinates.", GetFields:=True), _
            NewCommandParameter("toyfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The field of the end y coordinates.", GetFields:=True))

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

        AddCommandDefinition("countpntsinpolys", "Count points in polygons", "Vector analysis", _
            "Adds a field to the polygons holding the number of points in each, or the sum of a weight field of those points.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The polygon data source (updated)."), _
            NewCommandParameter("pnt", GME_PARAMETER_TYPE.TYPE_POINT, "The point data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The new count field.", IsOutput:=True), _
            NewCommandParameter("weightfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A numeric point field to sum instead of counting.", IsOptional:=True, GetFields:=True))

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

        AddCommandDefinition("epi.simstartofoutbreak", "Start of outbreak simulation", "Epidemics and simulations", _
            "Runs an SEIR model until a target number of deaths a number of times and writes the death times and intervals (deathtimes.csv) and the probability of a major outbreak after each death (awpmo.csv).", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("deaths", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of deaths that ends each run."), _
            NewCommandParameter("diseasedeathonly", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Count only the deaths from the disease (default TRUE).", IsOptional:=True), _
            NewCommandParameter("bailout", GME_PARAMETER_TYPE.TYPE_REAL, "The time that ends a run in any case (default 1000000).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimpatchocc1", "Patch occupancy simulation", "Epidemics and simulations", _
            "Draws the parameters of the patch occupancy model from their priors and simulates it a number of times, appending each run to <prefix>_ABC.csv; with fitthreshold, fittarget and writelimit it writes <prefix>_fitsims.csv and <prefix>_rawsims.csv instead.", _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The patch file (CSV with a header: ID, NAME, X, Y, two unused columns, the trickle distance, then the size at each time step)."), _
            NewCommandParameter("inocc", GME_PARAMETER_TYPE.TYPE_FILE, "The observed occupancy file (CSV with a header: TIME, NAME; one record per occupied patch and time step)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("timesteps", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps."), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_INTEGER, "The burn-in length (default 1).", IsOptional:=True), _
            NewCommandParameter("metric", GME_PARAMETER_TYPE.TYPE_INTEGER, "The distance metric (1 to 6) that decides acceptance (default 1).", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("writedata", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the simulated data of each run (default FALSE).", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest beta of the prior."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest beta of the prior."), _
            NewCommandParameter("mindelta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest delta of the prior."), _
            NewCommandParameter("maxdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest delta of the prior."), _
            NewCommandParameter("minkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest kappa of the prior."), _
            NewCommandParameter("maxkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The largest kappa of the prior."), _
            NewCommandParameter("minpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest psi of the prior."), _
            NewCommandParameter("maxpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest psi of the prior."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("minphi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest phi of the prior."), _
            NewCommandParameter("maxphi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest phi of the prior."), _
            NewCommandParameter("gamma1", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma1 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma2", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma2 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma3", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma3 (default 0).", IsOptional:=True), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The detection probability rho."), _
            NewCommandParameter("coeff", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The coefficients c(p1, p2, p3, p4) of tau = p1 + p2 mu + p3 mu^2 + p4 mu^3; missing ones are 0."), _
            NewCommandParameter("fitthreshold", GME_PARAMETER_TYPE.TYPE_REAL, "With fittarget and writelimit: the fit threshold.", IsOptional:=True), _
            NewCommandParameter("fittarget", GME_PARAMETER_TYPE.TYPE_INTEGER, "With fitthreshold and writelimit: the number of runs kept in _fitsims.csv.", IsOptional:=True), _
            NewCommandParameter("writelimit", GME_PARAMETER_TYPE.TYPE_INTEGER, "With fitthreshold and fittarget: the number of runs written to _rawsims.csv.", IsOptional:=True))

        AddCommandDefinition("epi.stochsimpatchocc1smc", "Patch occupancy SMC fit", "Epidemics and simulations", _
            "Fits the patch occupancy model by sequential Monte Carlo ABC with a fixed perturbation kernel and no weights, and writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The patch file (CSV with a header: ID, NAME, X, Y, two unused columns, the trickle distance, then the size at each time step)."), _
            NewCommandParameter("inocc", GME_PARAMETER_TYPE.TYPE_FILE, "The observed occupancy file (CSV with a header: TIME, NAME; one record per occupied patch and time step)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("timesteps", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps."), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_INTEGER, "The burn-in length (default 1).", IsOptional:=True), _
            NewCommandParameter("metric", GME_PARAMETER_TYPE.TYPE_INTEGER, "The distance metric (1 to 6) that decides acceptance (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest beta of the prior."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest beta of the prior."), _
            NewCommandParameter("mindelta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest delta of the prior."), _
            NewCommandParameter("maxdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest delta of the prior."), _
            NewCommandParameter("minkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest kappa of the prior."), _
            NewCommandParameter("maxkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The largest kappa of the prior."), _
            NewCommandParameter("minpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest psi of the prior."), _
            NewCommandParameter("maxpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest psi of the prior."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("minphi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest phi of the prior."), _
            NewCommandParameter("maxphi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest phi of the prior."), _
            NewCommandParameter("gamma1", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma1 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma2", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma2 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma3", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma3 (default 0).", IsOptional:=True), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The detection probability rho."), _
            NewCommandParameter("coeff", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The coefficients c(p1, p2, p3, p4) of tau = p1 + p2 mu + p3 mu^2 + p4 mu^3; missing ones are 0."), _
            NewCommandParameter("kbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the beta perturbation."), _
            NewCommandParameter("kdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the delta perturbation."), _
            NewCommandParameter("kkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the kappa perturbation."), _
            NewCommandParameter("kpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the psi perturbation."), _
            NewCommandParameter("kmu", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the mu perturbation."), _
            NewCommandParameter("kphi", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the phi perturbation."))

        AddCommandDefinition("epi.stochsimpatchocc1smc2", "Patch occupancy SMC fit 2", "Epidemics and simulations", _
            "Fits the patch occupancy model by sequential Monte Carlo ABC with importance weights, and writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The patch file (CSV with a header: ID, NAME, X, Y, two unused columns, the trickle distance, then the size at each time step)."), _
            NewCommandParameter("inocc", GME_PARAMETER_TYPE.TYPE_FILE, "The observed occupancy file (CSV with a header: TIME, NAME; one record per occupied patch and time step)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("timesteps", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps."), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_INTEGER, "The burn-in length (default 1).", IsOptional:=True), _
            NewCommandParameter("metric", GME_PARAMETER_TYPE.TYPE_INTEGER, "The distance metric (1 to 6) that decides acceptance (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest beta of the prior."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest beta of the prior."), _
            NewCommandParameter("mindelta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest delta of the prior."), _
            NewCommandParameter("maxdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest delta of the prior."), _
            NewCommandParameter("minkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest kappa of the prior."), _
            NewCommandParameter("maxkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The largest kappa of the prior."), _
            NewCommandParameter("minpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest psi of the prior."), _
            NewCommandParameter("maxpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest psi of the prior."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("minphi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest phi of the prior."), _
            NewCommandParameter("maxphi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest phi of the prior."), _
            NewCommandParameter("gamma1", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma1 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma2", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma2 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma3", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma3 (default 0).", IsOptional:=True), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The detection probability rho."), _
            NewCommandParameter("coeff", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The coefficients c(p1, p2, p3, p4) of tau = p1 + p2 mu + p3 mu^2 + p4 mu^3; missing ones are 0."), _
            NewCommandParameter("kbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the beta perturbation."), _
            NewCommandParameter("kdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the delta perturbation."), _
            NewCommandParameter("kkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the kappa perturbation."), _
            NewCommandParameter("kpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the psi perturbation."), _
            NewCommandParameter("kmu", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the mu perturbation."), _
            NewCommandParameter("kphi", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the phi perturbation."))

        AddCommandDefinition("epi.stochsimpatchocc1smc3", "Patch occupancy SMC fit 3", "Epidemics and simulations", _
            "Fits the patch occupancy model by sequential Monte Carlo ABC with importance weights and kernels set from the previous stage, and writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The patch file (CSV with a header: ID, NAME, X, Y, two unused columns, the trickle distance, then the size at each time step)."), _
            NewCommandParameter("inocc", GME_PARAMETER_TYPE.TYPE_FILE, "The observed occupancy file (CSV with a header: TIME, NAME; one record per occupied patch and time step)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("timesteps", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps."), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_INTEGER, "The burn-in length (default 1).", IsOptional:=True), _
            NewCommandParameter("metric", GME_PARAMETER_TYPE.TYPE_INTEGER, "The distance metric (1 to 6) that decides acceptance (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest beta of the prior."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest beta of the prior."), _
            NewCommandParameter("mindelta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest delta of the prior."), _
            NewCommandParameter("maxdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest delta of the prior."), _
            NewCommandParameter("minkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest kappa of the prior."), _
            NewCommandParameter("maxkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The largest kappa of the prior."), _
            NewCommandParameter("minpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest psi of the prior."), _
            NewCommandParameter("maxpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest psi of the prior."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("minphi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest phi of the prior."), _
            NewCommandParameter("maxphi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest phi of the prior."), _
            NewCommandParameter("gamma1", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma1 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma2", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma2 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma3", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma3 (default 0).", IsOptional:=True), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The detection probability rho."), _
            NewCommandParameter("coeff", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The coefficients c(p1, p2, p3, p4) of tau = p1 + p2 mu + p3 mu^2 + p4 mu^3; missing ones are 0."))

        AddCommandDefinition("epi.stochsimpatchocc1smc4", "Patch occupancy SMC fit 4", "Epidemics and simulations", _
            "Fits the patch occupancy model by sequential Monte Carlo ABC with importance weights (variant 4), and writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The patch file (CSV with a header: ID, NAME, X, Y, two unused columns, the trickle distance, then the size at each time step)."), _
            NewCommandParameter("inocc", GME_PARAMETER_TYPE.TYPE_FILE, "The observed occupancy file (CSV with a header: TIME, NAME; one record per occupied patch and time step)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("timesteps", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps."), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_INTEGER, "The burn-in length (default 1).", IsOptional:=True), _
            NewCommandParameter("metric", GME_PARAMETER_TYPE.TYPE_INTEGER, "The distance metric (1 to 6) that decides acceptance (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest beta of the prior."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest beta of the prior."), _
            NewCommandParameter("mindelta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest delta of the prior."), _
            NewCommandParameter("maxdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest delta of the prior."), _
            NewCommandParameter("minkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest kappa of the prior."), _
            NewCommandParameter("maxkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The largest kappa of the prior."), _
            NewCommandParameter("minpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest psi of the prior."), _
            NewCommandParameter("maxpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest psi of the prior."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("minphi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest phi of the prior."), _
            NewCommandParameter("maxphi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest phi of the prior."), _
            NewCommandParameter("gamma1", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma1 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma2", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma2 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma3", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma3 (default 0).", IsOptional:=True), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The detection probability rho."), _
            NewCommandParameter("coeff", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The coefficients c(p1, p2, p3, p4) of tau = p1 + p2 mu + p3 mu^2 + p4 mu^3; missing ones are 0."), _
            NewCommandParameter("kbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the beta perturbation."), _
            NewCommandParameter("kdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the delta perturbation."), _
            NewCommandParameter("kkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the kappa perturbation."), _
            NewCommandParameter("kpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the psi perturbation."), _
            NewCommandParameter("kmu", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the mu perturbation."), _
            NewCommandParameter("kphi", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the phi perturbation."))

        AddCommandDefinition("epi.stochsimpatchocc1smc5", "Patch occupancy SMC fit 5", "Epidemics and simulations", _
            "Fits the patch occupancy model by sequential Monte Carlo ABC with importance weights (variant 5), and writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The patch file (CSV with a header: ID, NAME, X, Y, two unused columns, the trickle distance, then the size at each time step)."), _
            NewCommandParameter("inocc", GME_PARAMETER_TYPE.TYPE_FILE, "The observed occupancy file (CSV with a header: TIME, NAME; one record per occupied patch and time step)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("timesteps", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps."), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_INTEGER, "The burn-in length (default 1).", IsOptional:=True), _
            NewCommandParameter("metric", GME_PARAMETER_TYPE.TYPE_INTEGER, "The distance metric (1 to 6) that decides acceptance (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest beta of the prior."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest beta of the prior."), _
            NewCommandParameter("mindelta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest delta of the prior."), _
            NewCommandParameter("maxdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest delta of the prior."), _
            NewCommandParameter("minkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest kappa of the prior."), _
            NewCommandParameter("maxkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The largest kappa of the prior."), _
            NewCommandParameter("minpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest psi of the prior."), _
            NewCommandParameter("maxpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest psi of the prior."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("minphi", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest phi of the prior."), _
            NewCommandParameter("maxphi", GME_PARAMETER_TYPE.TYPE_REAL, "The largest phi of the prior."), _
            NewCommandParameter("gamma1", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma1 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma2", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma2 (default 0).", IsOptional:=True), _
            NewCommandParameter("gamma3", GME_PARAMETER_TYPE.TYPE_REAL, "The fixed parameter gamma3 (default 0).", IsOptional:=True), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The detection probability rho."), _
            NewCommandParameter("coeff", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The coefficients c(p1, p2, p3, p4) of tau = p1 + p2 mu + p3 mu^2 + p4 mu^3; missing ones are 0."), _
            NewCommandParameter("kbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the beta perturbation."), _
            NewCommandParameter("kdelta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the delta perturbation."), _
            NewCommandParameter("kkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the kappa perturbation."), _
            NewCommandParameter("kpsi", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the psi perturbation."), _
            NewCommandParameter("kmu", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the mu perturbation."), _
            NewCommandParameter("kphi", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the phi perturbation."))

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

        AddCommandDefinition("epi.stochsimseiivhi", "Stochastic SEIIV simulation with highly infectious hosts", "Epidemics and simulations", _
            "Runs the SEIIV model with normal and highly infectious hosts a number of times and writes the fade-out and extinction times, the statistics of each run and the infectious counts as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("infectioushi", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the highly infectious class."), _
            NewCommandParameter("phi", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of the exposed that become highly infectious."), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission scaling parameter rho."), _
            NewCommandParameter("himodel", GME_PARAMETER_TYPE.TYPE_INTEGER, "The highly infectious model, 1 to 5 (default 0).", IsOptional:=True), _
            NewCommandParameter("r0", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Count the secondary infections of the first case only (R0) (default FALSE).", IsOptional:=True), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimseiivhi_r0grid", "R0 grid of the SEIIV model with highly infectious hosts", "Epidemics and simulations", _
            "Estimates R0 of the SEIIV model over a grid of transmission rates and kappa values (the mean over the runs of each cell) and writes the grid as the R script r0matrix.r.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("infectioushi", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the highly infectious class."), _
            NewCommandParameter("phi", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of the exposed that become highly infectious."), _
            NewCommandParameter("himodel", GME_PARAMETER_TYPE.TYPE_INTEGER, "The highly infectious model, 1 to 5 (default 0).", IsOptional:=True), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest transmission rate."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest transmission rate."), _
            NewCommandParameter("betainterval", GME_PARAMETER_TYPE.TYPE_REAL, "The step between the transmission rates of the grid."), _
            NewCommandParameter("minkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest kappa."), _
            NewCommandParameter("maxkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The largest kappa."), _
            NewCommandParameter("kappainterval", GME_PARAMETER_TYPE.TYPE_REAL, "The step between the kappa values of the grid."), _
            NewCommandParameter("r0limit", GME_PARAMETER_TYPE.TYPE_REAL, "The mean R0 above which the larger transmission rates of a kappa are skipped."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimseiivhismc", "SMC fit of the SEIIV model with highly infectious hosts", "Epidemics and simulations", _
            "Fits rho, the highly infectious model and the transmission model (with eps and Nt for model 3) of the SEIIV model to an observed outbreak size distribution by sequential Monte Carlo ABC, and writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations per candidate particle (default 1).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("observed", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The observed outbreak size distribution, as c(...)."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("infectioushi", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the highly infectious class."), _
            NewCommandParameter("phi", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of the exposed that become highly infectious."), _
            NewCommandParameter("minrho", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest rho of the prior."), _
            NewCommandParameter("maxrho", GME_PARAMETER_TYPE.TYPE_REAL, "The largest rho of the prior."), _
            NewCommandParameter("krho", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the rho perturbation."), _
            NewCommandParameter("mineps", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest eps of the prior (transmission model 3)."), _
            NewCommandParameter("maxeps", GME_PARAMETER_TYPE.TYPE_REAL, "The largest eps of the prior (transmission model 3)."), _
            NewCommandParameter("keps", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the eps perturbation."), _
            NewCommandParameter("minnt", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest Nt of the prior (transmission model 3)."), _
            NewCommandParameter("maxnt", GME_PARAMETER_TYPE.TYPE_REAL, "The largest Nt of the prior (transmission model 3)."), _
            NewCommandParameter("knt", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the Nt perturbation."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimseiivhismc_2", "SMC fit of the SEIIV model (rho and beta)", "Epidemics and simulations", _
            "Fits rho, beta and the highly infectious model of the SEIIV model to an observed outbreak size distribution by sequential Monte Carlo ABC, and writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations per candidate particle (default 1).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("observed", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The observed outbreak size distribution, as c(...)."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("infectioushi", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the highly infectious class."), _
            NewCommandParameter("phi", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of the exposed that become highly infectious."), _
            NewCommandParameter("transmodel", GME_PARAMETER_TYPE.TYPE_INTEGER, "The transmission model."), _
            NewCommandParameter("minrho", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest rho of the prior."), _
            NewCommandParameter("maxrho", GME_PARAMETER_TYPE.TYPE_REAL, "The largest rho of the prior."), _
            NewCommandParameter("krho", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the rho perturbation."), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest transmission rate."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest transmission rate."), _
            NewCommandParameter("kbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the beta perturbation."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimseiivhismc_3", "SMC fit of the SEIIV model with detection (rho and beta)", "Epidemics and simulations", _
            "Fits rho and beta (and the highly infectious model) of the SEIIV model by sequential Monte Carlo ABC to an observed distribution of detected outbreak sizes, computed in R; writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations per candidate particle (default 1).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("observed", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The observed outbreak size distribution, as c(...)."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("infectioushi", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the highly infectious class."), _
            NewCommandParameter("phi", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of the exposed that become highly infectious."), _
            NewCommandParameter("himodel", GME_PARAMETER_TYPE.TYPE_INTEGER, "The highly infectious model, 1 to 5; 0 or less draws it for each particle (default 0).", IsOptional:=True), _
            NewCommandParameter("minrho", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest rho of the prior."), _
            NewCommandParameter("maxrho", GME_PARAMETER_TYPE.TYPE_REAL, "The largest rho of the prior."), _
            NewCommandParameter("krho", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the rho perturbation."), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest transmission rate."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest transmission rate."), _
            NewCommandParameter("kbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the beta perturbation."), _
            NewCommandParameter("detection", GME_PARAMETER_TYPE.TYPE_REAL, "The probability that a case is detected."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimseiivhismc_4", "SMC fit of the SEIIV model with detection (rho, beta from rho)", "Epidemics and simulations", _
            "Fits rho (and the highly infectious model) of the SEIIV model, with beta a cubic in rho, by sequential Monte Carlo ABC to an observed distribution of detected outbreak sizes, computed in R; writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations per candidate particle (default 1).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("observed", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The observed outbreak size distribution, as c(...)."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("infectioushi", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the highly infectious class."), _
            NewCommandParameter("phi", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of the exposed that become highly infectious."), _
            NewCommandParameter("himodel", GME_PARAMETER_TYPE.TYPE_INTEGER, "The highly infectious model, 1 to 5; 0 or less draws it for each particle (default 0).", IsOptional:=True), _
            NewCommandParameter("minrho", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest rho of the prior."), _
            NewCommandParameter("maxrho", GME_PARAMETER_TYPE.TYPE_REAL, "The largest rho of the prior."), _
            NewCommandParameter("krho", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the rho perturbation."), _
            NewCommandParameter("detection", GME_PARAMETER_TYPE.TYPE_REAL, "The probability that a case is detected."), _
            NewCommandParameter("coeff", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The coefficients of the cubic in rho giving beta, four per highly infectious model, as c(...)."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimseir", "Stochastic SEIR simulation", "Epidemics and simulations", _
            "Runs a stochastic SEIR model a number of times and writes each run's S, E, I, N and persistence series as rows of the raw CSV files in the ""_raw"" folder beside the output folder.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("timestep", GME_PARAMETER_TYPE.TYPE_REAL, "The time step of the output time series."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True), _
            NewCommandParameter("nr", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of recovered (default 0).", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_FILE, "A debug file to write (overwritten).", IsOptional:=True, IsOutput:=True))

        AddCommandDefinition("epi.stochsimseir2", "Stochastic SEIR simulation (until fade-out)", "Epidemics and simulations", _
            "Runs a stochastic SEIR model until the infection fades out, a number of times, and writes the fade-out and extinction times and the statistics of each run as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True), _
            NewCommandParameter("nr", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of recovered (default 0).", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_FILE, "A debug file to write (overwritten).", IsOptional:=True, IsOutput:=True))

        AddCommandDefinition("epi.stochsimsir", "Stochastic SIR simulation", "Epidemics and simulations", _
            "Runs a stochastic SIR model a number of times; writes each run's series to the raw CSV files in the ""_raw"" folder beside the output folder, and their summary statistics over time, the fade-out and extinction times and the statistics of each run in the output folder.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("timestep", GME_PARAMETER_TYPE.TYPE_REAL, "The time step of the output time series."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True), _
            NewCommandParameter("nr", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of recovered (default 0).", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_FILE, "A debug file to write (overwritten).", IsOptional:=True, IsOutput:=True))

        AddCommandDefinition("epi.stochsimspom", "Stochastic patch occupancy simulation", "Epidemics and simulations", _
            "Runs the patch occupancy model a number of times and writes the summed T and V vectors of every run as an R script of two matrices.", _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The input population data file."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output R script file.", IsOutput:=True), _
            NewCommandParameter("model", GME_PARAMETER_TYPE.TYPE_LIST, "The model to run; options: R2, D2."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of runs (default 1).", IsOptional:=True), _
            NewCommandParameter("initinf", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infected patches.", IsOptional:=True), _
            NewCommandParameter("nv", GME_PARAMETER_TYPE.TYPE_INTEGER, "The length of the V vector."), _
            NewCommandParameter("nt", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps written (the length of the T vector)."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter beta."), _
            NewCommandParameter("delta", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter delta."), _
            NewCommandParameter("kappa", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter kappa."), _
            NewCommandParameter("psi", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter psi."), _
            NewCommandParameter("mu", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter mu."), _
            NewCommandParameter("phi", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter phi."), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter rho."), _
            NewCommandParameter("tau", GME_PARAMETER_TYPE.TYPE_REAL, "Model parameter tau."), _
            NewCommandParameter("timesteps", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of time steps simulated, at least nt (default nt).", IsOptional:=True), _
            NewCommandParameter("burnin", GME_PARAMETER_TYPE.TYPE_INTEGER, "The length of the burn-in (default 1).", IsOptional:=True), _
            NewCommandParameter("writedata", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the data of each run beside the output script, as <name>_run<n>_iter1_*.csv (default FALSE).", IsOptional:=True), _
            NewCommandParameter("writelimit", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of runs whose data are written.", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True))

        AddCommandDefinition("export.asciigrid", "Export a raster to an ASCII grid", "Rasters", _
            "Writes one band of a raster to an ASCII grid text file (a six-line header, then one line of values per row).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The input raster."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output ASCII grid file.", IsOutput:=True), _
            NewCommandParameter("band", GME_PARAMETER_TYPE.TYPE_INTEGER, "The band to write (0 for the first, the default).", IsOptional:=True), _
            NewCommandParameter("nodata", GME_PARAMETER_TYPE.TYPE_TEXT, "The value written for NoData cells (default the raster's NoData value).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimspseirthesis1", "Stochastic SEIR simulation in groups", "Epidemics and simulations", _
            "Runs the SEIR model in groups of the given sizes a number of times and writes the first run's matrices and the outbreaks, transmissions between groups and summary of every run as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("groupsizes", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The size of each group, as c(...); 6, 12, 24 or 48 groups."), _
            NewCommandParameter("vstages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of vaccinated stages (default 1).", IsOptional:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The step interval."), _
            NewCommandParameter("eps", GME_PARAMETER_TYPE.TYPE_REAL, "The contact rate parameter eps (0 density, 1 frequency dependent)."), _
            NewCommandParameter("nt", GME_PARAMETER_TYPE.TYPE_REAL, "The contact rate target population size Nt."), _
            NewCommandParameter("kappa", GME_PARAMETER_TYPE.TYPE_REAL, "The distance decay of the transmission between populations."), _
            NewCommandParameter("mu", GME_PARAMETER_TYPE.TYPE_REAL, "The mixing parameter mu."), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission scaling parameter rho."), _
            NewCommandParameter("r0", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Count the secondary infections of the first case only (R0) (default FALSE).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimspseirthesis1_init1", "Initial SMC sample of the grouped SEIR model", "Epidemics and simulations", _
            "Draws the initial sample of particles (mu, beta and the group structure model) of the grouped SEIR model from the prior by ABC against an observed distribution of detected outbreak sizes, computed in R, and writes it as a CSV file.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations per candidate particle (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("observed", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The observed outbreak size distribution, as c(...)."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("vstages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of vaccinated stages (default 1).", IsOptional:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The step interval."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest transmission rate."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest transmission rate."), _
            NewCommandParameter("model", GME_PARAMETER_TYPE.TYPE_INTEGER, "The group structure model, 1 to 4 (6, 12, 24 or 48 groups of 288 hosts); 0 draws it for each particle (default 0).", IsOptional:=True), _
            NewCommandParameter("detection", GME_PARAMETER_TYPE.TYPE_REAL, "The probability that a case is detected."))

        AddCommandDefinition("epi.stochsimspseirthesis1_r0grid", "R0 grid of the grouped SEIR model", "Epidemics and simulations", _
            "Estimates R0 of the grouped SEIR model over a grid of transmission rates and kappa values and writes the grid as the R script r0matrix.r.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("groupsizes", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The size of each group, as c(...); 6, 12, 24 or 48 groups."), _
            NewCommandParameter("vstages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of vaccinated stages (default 1).", IsOptional:=True), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest transmission rate."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest transmission rate."), _
            NewCommandParameter("betainterval", GME_PARAMETER_TYPE.TYPE_REAL, "The step between the transmission rates of the grid."), _
            NewCommandParameter("minkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest kappa."), _
            NewCommandParameter("maxkappa", GME_PARAMETER_TYPE.TYPE_REAL, "The largest kappa."), _
            NewCommandParameter("kappainterval", GME_PARAMETER_TYPE.TYPE_REAL, "The step between the kappa values of the grid."), _
            NewCommandParameter("r0limit", GME_PARAMETER_TYPE.TYPE_REAL, "The mean R0 above which the larger transmission rates of a kappa are skipped."))

        AddCommandDefinition("epi.stochsimspseirthesis1_smc1", "SMC fit of the grouped SEIR model (mu and beta)", "Epidemics and simulations", _
            "Fits mu, beta and the group structure model of the grouped SEIR model by sequential Monte Carlo ABC to an observed distribution of detected outbreak sizes, computed in R; writes the initial sample and the particles of each stage as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations per candidate particle (default 1).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("observed", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The observed outbreak size distribution, as c(...)."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("vstages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of vaccinated stages (default 1).", IsOptional:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The step interval."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("kmu", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the mu perturbation."), _
            NewCommandParameter("minbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest transmission rate."), _
            NewCommandParameter("maxbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The largest transmission rate."), _
            NewCommandParameter("kbeta", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the beta perturbation."), _
            NewCommandParameter("model", GME_PARAMETER_TYPE.TYPE_INTEGER, "The group structure model, 1 to 4 (6, 12, 24 or 48 groups of 288 hosts); 0 draws it for each particle (default 0).", IsOptional:=True), _
            NewCommandParameter("detection", GME_PARAMETER_TYPE.TYPE_REAL, "The probability that a case is detected."), _
            NewCommandParameter("initsample", GME_PARAMETER_TYPE.TYPE_FILE, "An initial sample file (as written by epi.stochsimspseirthesis1_init1) to start from instead of sampling the prior.", IsOptional:=True))

        AddCommandDefinition("epi.stochsimspseirthesis1_smc2", "SMC fit of the grouped SEIR model (mu, beta from mu)", "Epidemics and simulations", _
            "Fits mu and the group structure model of the grouped SEIR model, with beta a polynomial in mu, by sequential Monte Carlo ABC to an observed distribution of detected outbreak sizes, computed in R; writes the particles of each stage as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output file names (default none).", IsOptional:=True), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations per candidate particle (default 1).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("particles", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of particles per SMC stage."), _
            NewCommandParameter("epsilon", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The tolerance of each SMC stage, as c(...); one stage per value."), _
            NewCommandParameter("observed", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The observed outbreak size distribution, as c(...)."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("vstages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of vaccinated stages (default 1).", IsOptional:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The step interval."), _
            NewCommandParameter("minmu", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest mu of the prior."), _
            NewCommandParameter("maxmu", GME_PARAMETER_TYPE.TYPE_REAL, "The largest mu of the prior."), _
            NewCommandParameter("kmu", GME_PARAMETER_TYPE.TYPE_REAL, "The standard deviation of the mu perturbation."), _
            NewCommandParameter("model", GME_PARAMETER_TYPE.TYPE_INTEGER, "The group structure model, 1 to 4 (6, 12, 24 or 48 groups of 288 hosts); 0 draws it for each particle (default 0).", IsOptional:=True), _
            NewCommandParameter("detection", GME_PARAMETER_TYPE.TYPE_REAL, "The probability that a case is detected."), _
            NewCommandParameter("coeff", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The coefficients of the polynomial in mu giving beta, five per group structure model (six for model 4), as c(...)."))

        AddCommandDefinition("epi.stochsimspseirv", "Stochastic spatial SEIRV simulation", "Epidemics and simulations", _
            "Runs the SEIRV model in populations read from a file, linked by distance on a torus, a number of times and writes the first run's matrices and the outbreaks, transmissions between populations and summary of every run as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("inpop", GME_PARAMETER_TYPE.TYPE_FILE, "The population file (CSV with a header: ID, X, Y, S, E, I, R, V)."), _
            NewCommandParameter("npop", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of populations in the population file."), _
            NewCommandParameter("xmin", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest x of the (toroidal) extent."), _
            NewCommandParameter("xmax", GME_PARAMETER_TYPE.TYPE_REAL, "The largest x of the extent."), _
            NewCommandParameter("ymin", GME_PARAMETER_TYPE.TYPE_REAL, "The smallest y of the extent."), _
            NewCommandParameter("ymax", GME_PARAMETER_TYPE.TYPE_REAL, "The largest y of the extent."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("eps", GME_PARAMETER_TYPE.TYPE_REAL, "The contact rate parameter eps (0 density, 1 frequency dependent)."), _
            NewCommandParameter("nt", GME_PARAMETER_TYPE.TYPE_REAL, "The contact rate target population size Nt."), _
            NewCommandParameter("kappa", GME_PARAMETER_TYPE.TYPE_REAL, "The distance decay of the transmission between populations."), _
            NewCommandParameter("rho", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission scaling parameter rho."), _
            NewCommandParameter("vstages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of vaccinated stages (default 1).", IsOptional:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The step interval."))

        AddCommandDefinition("epi.stochsimvalvatec1", "Stochastic SEI simulation (Valvatec model 1)", "Epidemics and simulations", _
            "Runs the Valvatec model 1 (SEI) a number of times and writes the summary statistics of each class over time, the fade-out and extinction times and the statistics of each run as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("timestep", GME_PARAMETER_TYPE.TYPE_REAL, "The time step of the output time series."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_FILE, "A debug file to write (overwritten).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("inmemory", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Keep every run in memory and write the raw tables (rawsusc, rawexp, rawinf) in the output folder, instead of writing each run to the raw files in the ""_raw"" folder beside it (default FALSE).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimvalvatec1_2", "Stochastic SEI simulation (Valvatec model 1.2)", "Epidemics and simulations", _
            "Runs the Valvatec model 1.2 until the infection fades out, a number of times, and writes the fade-out and extinction times and the statistics of each run as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True), _
            NewCommandParameter("nv", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of vaccinated (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimvalvatec2", "Stochastic SEI simulation with slow incubators (Valvatec model 2)", "Epidemics and simulations", _
            "Runs the Valvatec model 2 (normal and slow incubators) a number of times and writes the summary statistics of each class over time, the fade-out and extinction times, the statistics of each run and the incubator counts as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("timestep", GME_PARAMETER_TYPE.TYPE_REAL, "The time step of the output time series."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("exposslow", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class for slow incubators."), _
            NewCommandParameter("propslow", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of slow incubators."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_FILE, "A debug file to write (overwritten).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("inmemory", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Keep every run in memory and write the raw tables (rawsusc, rawexp, rawinf) in the output folder, instead of writing each run to the raw files in the ""_raw"" folder beside it (default FALSE).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimvalvatec2_2", "Stochastic SEI simulation with slow incubators (Valvatec model 2.2)", "Epidemics and simulations", _
            "Runs the Valvatec model 2.2 until the infection fades out, a number of times, and writes the fade-out and extinction times, the statistics of each run and the incubator counts as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("exposslow", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class for slow incubators."), _
            NewCommandParameter("propslow", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of slow incubators."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimvalvatec3", "Stochastic SEI simulation with carriers (Valvatec model 3)", "Epidemics and simulations", _
            "Runs the Valvatec model 3 (normal and carrier infectious) a number of times and writes the summary statistics of each class over time, the fade-out and extinction times, the statistics of each run and the infectious counts as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("timestep", GME_PARAMETER_TYPE.TYPE_REAL, "The time step of the output time series."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("propcarrier", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of carriers."), _
            NewCommandParameter("initcarrier", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "The initial infectious are carriers (default FALSE).", IsOptional:=True), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_FILE, "A debug file to write (overwritten).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("inmemory", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Keep every run in memory and write the raw tables (rawsusc, rawexp, rawinf) in the output folder, instead of writing each run to the raw files in the ""_raw"" folder beside it (default FALSE).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimvalvatec3_2", "Stochastic SEI simulation with carriers (Valvatec model 3.2)", "Epidemics and simulations", _
            "Runs the Valvatec model 3.2 until the infection fades out, a number of times, and writes the fade-out and extinction times, the statistics of each run and the infectious counts as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("propcarrier", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of carriers."), _
            NewCommandParameter("initcarrier", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "The initial infectious are carriers (default FALSE).", IsOptional:=True), _
            NewCommandParameter("rq", GME_PARAMETER_TYPE.TYPE_REAL, "The carrier rate parameter Q."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimvalvatec4", "Stochastic SEI simulation with immunity (Valvatec model 4)", "Epidemics and simulations", _
            "Runs the Valvatec model 4 (a proportion immune) a number of times and writes the summary statistics of each class over time, the fade-out and extinction times, the statistics of each run and the infectious counts as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("duration", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each simulation."), _
            NewCommandParameter("timestep", GME_PARAMETER_TYPE.TYPE_REAL, "The time step of the output time series."), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("propimmune", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion immune."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_FILE, "A debug file to write (overwritten).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("inmemory", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Keep every run in memory and write the raw tables (rawsusc, rawexp, rawinf) in the output folder, instead of writing each run to the raw files in the ""_raw"" folder beside it (default FALSE).", IsOptional:=True))

        AddCommandDefinition("epi.stochsimvalvatec4_2", "Stochastic SEI simulation with immunity (Valvatec model 4.2)", "Epidemics and simulations", _
            "Runs the Valvatec model 4.2 until the infection fades out, a number of times, and writes the fade-out and extinction times, the statistics of each run and the infectious counts as CSV files.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("iterations", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulations (default 1).", IsOptional:=True), _
            NewCommandParameter("suffix", GME_PARAMETER_TYPE.TYPE_TEXT, "Text added to the name of every output file (default none).", IsOptional:=True), _
            NewCommandParameter("estages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of exposed stages (default 1).", IsOptional:=True), _
            NewCommandParameter("istages", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of infectious stages (default 1).", IsOptional:=True), _
            NewCommandParameter("birth", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("death", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("exposure", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the exposed class."), _
            NewCommandParameter("infectious", GME_PARAMETER_TYPE.TYPE_REAL, "The rate of leaving the infectious class."), _
            NewCommandParameter("beta", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate."), _
            NewCommandParameter("external", GME_PARAMETER_TYPE.TYPE_REAL, "The external infection rate (default 0).", IsOptional:=True), _
            NewCommandParameter("propimmune", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion immune."), _
            NewCommandParameter("ns", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles (default 1000).", IsOptional:=True), _
            NewCommandParameter("ne", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed (default 0).", IsOptional:=True), _
            NewCommandParameter("ni", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious (default 0).", IsOptional:=True))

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
            NewCommandParameter("type", GME_PARAMETER_TYPE.TYPE_LIST, "The type of the new fields (default STRING); options: SHORT, LONG, FLOAT, DOUBLE, STRING, DATE.", IsOptional:=True), _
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

        AddCommandDefinition("geom.clip", "Clip features by polygons", "Vector analysis", _
            "Writes the parts of the input features that lie inside the clip polygons, with the input attributes.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source."), _
            NewCommandParameter("clip", GME_PARAMETER_TYPE.TYPE_POLYGON, "The clip polygons."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FEATURE, "The output feature data source (same geometry type as the input).", IsOutput:=True))

        AddCommandDefinition("geom.difference", "Erase polygons from features", "Vector analysis", _
            "Erases the clip polygons from the input features, editing the input itself: features wholly inside a clip polygon are deleted.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source (edited)."), _
            NewCommandParameter("clip", GME_PARAMETER_TYPE.TYPE_POLYGON, "The polygons to erase."), _
            NewCommandParameter("singlepart", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write each remaining piece as its own feature (default FALSE).", IsOptional:=True))

        AddCommandDefinition("geom.extractpolygoncomponents", "Extract polygon components", "Vector analysis", _
            "Writes the components of the polygons: each outermost component, the exterior rings of each polygon (holes dropped), or the holes as polygons.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("type", GME_PARAMETER_TYPE.TYPE_LIST, "The components (default OUTERMOST); options: OUTERMOST, EXTERIOR, INTERIOR.", IsOptional:=True), _
            NewCommandParameter("copyfields", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Copy the attribute fields (default FALSE).", IsOptional:=True))

        AddCommandDefinition("geom.polygonfetch", "Polygon fetch", "Vector analysis", _
            "Writes the longest straight line inside each polygon between two of its vertices, with the polygon ID.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons, copied to the lines.", GetFields:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The sampling interval.", IsOptional:=True))

        AddCommandDefinition("geom.polygonfrontback", "Front and back sides of polygons", "Vector analysis", _
            "Writes the back (Front 0) and front (Front 1) outlines of each polygon as seen from a source point, with the polygon FID (PolyFID).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_LINE, "The output polyline data source.", IsOutput:=True), _
            NewCommandParameter("source", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The source point, as c(x, y)."))

        AddCommandDefinition("geom.polygonintersections", "Polygon overlaps", "Vector analysis", _
            "Writes the overlap of every pair of overlapping polygons, with the IDs of both (REFUID, CLIPUID).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons.", GetFields:=True))

        AddCommandDefinition("geom.splitpolysbylines", "Split polygons by lines", "Vector analysis", _
            "Cuts the polygons with the lines that cross them; the pieces and the uncut polygons are written with their attributes, or replace the polygons in place.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source."), _
            NewCommandParameter("line", GME_PARAMETER_TYPE.TYPE_LINE, "The cutting lines."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("update", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Split the input polygons in place instead of writing an output (default FALSE).", IsOptional:=True))

        AddCommandDefinition("gencirclesinpolys", "Generate circles in polygons", "Vector analysis", _
            "Fills each polygon with a triangular lattice of circles at a random offset; only circles wholly inside a polygon are written, numbered CIRCLEID and with the polygon's unique ID.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons, copied to the circles.", GetFields:=True), _
            NewCommandParameter("radius", GME_PARAMETER_TYPE.TYPE_REAL, "The radius of the circles."), _
            NewCommandParameter("spacing", GME_PARAMETER_TYPE.TYPE_REAL, "The distance between the centres (default radius x 1.732).", IsOptional:=True))

        AddCommandDefinition("gencondrandompnts", "Generate random points around points", "Vector analysis", _
            "Writes random points around each input point, offset by draws from a bivariate distribution; each carries the centre's unique ID and a point number.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input (centre) point data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("distribution", GME_PARAMETER_TYPE.TYPE_TEXT, "The offset distribution: c(BVNORMAL, sd) or c(BVUNIFORM, [minimum,] maximum) distance."), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of points per centre.", IsOptional:=True), _
            NewCommandParameter("nfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the number of points for each centre (instead of n).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the centres (default the object ID).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("mindist", GME_PARAMETER_TYPE.TYPE_REAL, "The minimum distance between the points of one centre.", IsOptional:=True), _
            NewCommandParameter("exclude", GME_PARAMETER_TYPE.TYPE_POLYGON, "Polygons in which no point may fall.", IsOptional:=True))

        AddCommandDefinition("genhexagonsinpolys", "Generate hexagons in polygons", "Vector analysis", _
            "Fills each polygon with a staggered lattice of hexagons at a random offset; only hexagons wholly inside a polygon are written, numbered HEXID and with the polygon's unique ID.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons, copied to the hexagons.", GetFields:=True), _
            NewCommandParameter("dimension", GME_PARAMETER_TYPE.TYPE_REAL, "The distance from a hexagon's centre to its flat sides."), _
            NewCommandParameter("spacing", GME_PARAMETER_TYPE.TYPE_REAL, "The gap between neighbouring hexagons (default 0).", IsOptional:=True))

        AddCommandDefinition("genmcp", "Generate minimum convex polygons", "Vector analysis", _
            "Writes the minimum convex polygon of the points: one for all of them, or one per unique ID with at least three points.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The field whose values group the points (default: all points in one polygon).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the points to use.", IsOptional:=True))

        AddCommandDefinition("genpointinpoly", "Generate a point in each polygon", "Vector analysis", _
            "Writes one point per polygon: its label point, which lies inside it, or its centroid.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("centroid", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the centroid instead of the label point (default FALSE).", IsOptional:=True), _
            NewCommandParameter("copyfields", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Copy the polygons' attributes to the points (default FALSE).", IsOptional:=True))

        AddCommandDefinition("genrandompnts", "Generate random points", "Vector analysis", _
            "Writes random points within an extent, within polygons, or within the cells of a raster, optionally at a minimum distance from each other and outside exclusion polygons.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of points."), _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The extent, as c(xmin, xmax, ymin, ymax).", IsOptional:=True), _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_GEODATASET, "Polygons or a raster to place the points in (instead of an extent).", IsOptional:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the polygons.", IsOptional:=True), _
            NewCommandParameter("mindist", GME_PARAMETER_TYPE.TYPE_REAL, "The minimum distance between points.", IsOptional:=True), _
            NewCommandParameter("exclude", GME_PARAMETER_TYPE.TYPE_POLYGON, "Polygons in which no point may fall.", IsOptional:=True), _
            NewCommandParameter("probsurface", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Raster only: accept points with a probability of the cell value over the largest value (default FALSE).", IsOptional:=True), _
            NewCommandParameter("preventnodata", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Raster only: keep points out of NoData cells (default TRUE).", IsOptional:=True))

        AddCommandDefinition("genregionsampleplots", "Generate regional sample plots", "Vector analysis", _
            "Builds a grid of sample plots, and optionally of zones, over reference polygons; plots are cut by barriers, small pieces merged into neighbours, and plots without suitable habitat dropped.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The reference polygon data source: plots are kept where they meet it."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output plot polygon data source.", IsOutput:=True), _
            NewCommandParameter("plotsize", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The plot size: one value or c(width, height)."), _
            NewCommandParameter("outzones", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output zone polygon data source.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("zonesize", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The zone size: one value or c(width, height).", IsOptional:=True), _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The extent of the grids, as c(xmin, xmax, ymin, ymax) (default the reference's).", IsOptional:=True), _
            NewCommandParameter("snap", GME_PARAMETER_TYPE.TYPE_REAL, "Round the extent outwards to a multiple of this value.", IsOptional:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the reference polygons.", IsOptional:=True), _
            NewCommandParameter("barrierpolygons", GME_PARAMETER_TYPE.TYPE_POLYGON, "Polygons cut out of the plots.", IsOptional:=True), _
            NewCommandParameter("barrierlines", GME_PARAMETER_TYPE.TYPE_LINE, "Lines that split the plots.", IsOptional:=True), _
            NewCommandParameter("minarea", GME_PARAMETER_TYPE.TYPE_REAL, "The share of a whole plot below which a piece is merged (default 0.8).", IsOptional:=True), _
            NewCommandParameter("tolerance", GME_PARAMETER_TYPE.TYPE_REAL, "The distance tolerance of the merges (default 1).", IsOptional:=True), _
            NewCommandParameter("suitability", GME_PARAMETER_TYPE.TYPE_RASTER, "A habitat raster (1 = suitable): the proportion and area of suitable habitat are added and unsuitable plots dropped.", IsOptional:=True))

        AddCommandDefinition("genregularpntsinpolys", "Generate regular points in polygons", "Vector analysis", _
            "Writes a regular grid of points inside each polygon, optionally rotated and at a random offset; each point carries the polygon's unique ID and a point number.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons, copied to the points.", GetFields:=True), _
            NewCommandParameter("xdist", GME_PARAMETER_TYPE.TYPE_REAL, "The distance between points along x.", IsOptional:=True), _
            NewCommandParameter("ydist", GME_PARAMETER_TYPE.TYPE_REAL, "The distance between points along y.", IsOptional:=True), _
            NewCommandParameter("xdistfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the x distance for each polygon.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("ydistfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the y distance for each polygon.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("rotation", GME_PARAMETER_TYPE.TYPE_REAL, "The rotation of the grid in radians (default 0).", IsOptional:=True), _
            NewCommandParameter("rotationfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the rotation (radians) for each polygon.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("randomize", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Start the grid at a random offset (default TRUE).", IsOptional:=True), _
            NewCommandParameter("exclude", GME_PARAMETER_TYPE.TYPE_POLYGON, "Polygons in which no point may fall.", IsOptional:=True))

        AddCommandDefinition("genshapes", "Generate shapes around points", "Vector analysis", _
            "Writes one polygon of a given shape, size and rotation around each point; each carries the point's object ID.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("shape", GME_PARAMETER_TYPE.TYPE_LIST, "The shape; options: CIRCLE, DIAMOND, HEXAGON, SQUARE, TRIANGLE, RECTANGLE, ELLIPSE."), _
            NewCommandParameter("dim1", GME_PARAMETER_TYPE.TYPE_REAL, "The first dimension: the radius, or half the width.", IsOptional:=True), _
            NewCommandParameter("dim2", GME_PARAMETER_TYPE.TYPE_REAL, "The second dimension (diamond, rectangle, ellipse): half the height.", IsOptional:=True), _
            NewCommandParameter("dim1field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the first dimension for each point.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("dim2field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the second dimension for each point.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("rotation", GME_PARAMETER_TYPE.TYPE_REAL, "The rotation in degrees (default 0).", IsOptional:=True), _
            NewCommandParameter("rotationfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the rotation (degrees) for each point.", IsOptional:=True, GetFields:=True))

        AddCommandDefinition("genstratrandompnts", "Generate stratified random points", "Vector analysis", _
            "Writes random points inside each polygon, a fixed number or a number from a field, each with the polygon's unique ID and a point number.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input polygon data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of points per polygon.", IsOptional:=True), _
            NewCommandParameter("nfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the number of points for each polygon (instead of n).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons (default the object ID).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("mindist", GME_PARAMETER_TYPE.TYPE_REAL, "The minimum distance between the points of one polygon.", IsOptional:=True), _
            NewCommandParameter("exclude", GME_PARAMETER_TYPE.TYPE_POLYGON, "Polygons in which no point may fall.", IsOptional:=True))

        AddCommandDefinition("genvecgrid", "Generate a vector grid", "Vector analysis", _
            "Writes a grid of points, lines or polygon cells over an extent, optionally only where it meets the features of the extent's data source.", _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FEATURE, "The output feature data source.", IsOutput:=True), _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_EXTENT, "The extent: a vector dataset, or c(xmin, xmax, ymin, ymax)."), _
            NewCommandParameter("cellsize", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The cell size: one value or c(width, height)."), _
            NewCommandParameter("type", GME_PARAMETER_TYPE.TYPE_LIST, "The grid type (default POLYGON); options: POINT, LINE, POLYGON.", IsOptional:=True), _
            NewCommandParameter("snap", GME_PARAMETER_TYPE.TYPE_REAL, "Round the extent outwards to a multiple of this value.", IsOptional:=True), _
            NewCommandParameter("overlap", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Keep only what meets the features of the extent's data source (default FALSE).", IsOptional:=True), _
            NewCommandParameter("offset", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Points: shift every other row by half a cell (default FALSE).", IsOptional:=True), _
            NewCommandParameter("idfield", GME_PARAMETER_TYPE.TYPE_TEXT, "The ID field of the grid features (default CELLID).", IsOptional:=True), _
            NewCommandParameter("firstid", GME_PARAMETER_TYPE.TYPE_INTEGER, "The first ID (default 1).", IsOptional:=True))

        AddCommandDefinition("generalizeregions", "Generalize regions", "Rasters", _
            "Merges the regions of a region group raster (see regiongroup) that hold fewer than a number of cells into their largest neighbouring region, and writes each cell's region value.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_RASTER, "The region group raster."), _
            NewCommandParameter("table", GME_PARAMETER_TYPE.TYPE_TABLE, "The region group table (REGIONID, CELLVAL, CELLCNT)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_RASTER, "The output raster.", IsOutput:=True), _
            NewCommandParameter("mincells", GME_PARAMETER_TYPE.TYPE_INTEGER, "The minimum number of cells of a region."), _
            NewCommandParameter("eightneighbours", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Count diagonal neighbours too (default TRUE).", IsOptional:=True))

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

        AddCommandDefinition("isectfeatures", "Intersect features", "Vector analysis", _
            "Writes where the features of one data source intersect one another, or the features of a second data source, as points, lines or polygons, with the IDs of both features.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the input.", GetFields:=True), _
            NewCommandParameter("in2", GME_PARAMETER_TYPE.TYPE_FEATURE, "A second feature data source.", IsOptional:=True), _
            NewCommandParameter("uidfield2", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the second data source.", IsOptional:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FEATURE, "The output feature data source.", IsOutput:=True), _
            NewCommandParameter("dim", GME_PARAMETER_TYPE.TYPE_LIST, "The dimension of the intersections (default 0); options: 0 (points), 1 (lines), 2 (polygons).", IsOptional:=True), _
            NewCommandParameter("copyfields", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Copy the attribute fields of the input (default FALSE).", IsOptional:=True))

        AddCommandDefinition("isectpntpoly", "Intersect points with polygons", "Vector analysis", _
            "Adds fields of the polygons to the points and fills them with the values of the polygon each point falls in.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The point data source (updated)."), _
            NewCommandParameter("poly", GME_PARAMETER_TYPE.TYPE_POLYGON, "The polygon data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A polygon field, or a c(...) list of fields.", GetFields:=True))

        AddCommandDefinition("isectpolypoly", "Intersect polygons with polygons", "Vector analysis", _
            "Adds fields to the zone polygons summarising a numeric field of the overlapping polygons: area-weighted mean (AWM), minimum (MIN), maximum (MAX) and apportioned sum (AWS), or the area of each class of a thematic field.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The zone polygon data source (updated)."), _
            NewCommandParameter("poly", GME_PARAMETER_TYPE.TYPE_POLYGON, "The polygons to summarise.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The numeric field to summarise.", GetFields:=True), _
            NewCommandParameter("prefix", GME_PARAMETER_TYPE.TYPE_TEXT, "A prefix for the new field names.", IsOptional:=True), _
            NewCommandParameter("thematic", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Treat the (integer) field as classes and write the area of each class (default FALSE).", IsOptional:=True), _
            NewCommandParameter("proportion", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "With thematic, write each class as a proportion of the zone area (default FALSE).", IsOptional:=True), _
            NewCommandParameter("awm", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the area-weighted mean (default TRUE).", IsOptional:=True), _
            NewCommandParameter("min", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the minimum (default TRUE).", IsOptional:=True), _
            NewCommandParameter("max", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the maximum (default TRUE).", IsOptional:=True), _
            NewCommandParameter("aws", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the apportioned sum (default TRUE).", IsOptional:=True))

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

        AddCommandDefinition("kmeans", "K-means clustering (R)", "R statistics", _
            "Groups the features into clusters by R's k-means over numeric fields and writes each feature's cluster number into a field.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("fields", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The numeric fields to cluster on, as c(a, b, ...).", GetFields:=True, MultiChoice:=True), _
            NewCommandParameter("clusters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of clusters (default 10).", IsOptional:=True), _
            NewCommandParameter("iters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The maximum number of iterations (default 10).", IsOptional:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The cluster field (default CLUSTER).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "A text file for the clusters' sizes, within-cluster sums of squares and centres.", IsOptional:=True, IsOutput:=True))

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

        AddCommandDefinition("lineofsight2d", "Line of sight (2D)", "Vector analysis", _
            "Writes the area visible within a radius of a source point, or of each point of a point data source, past barrier polygons.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The barrier polygons."), _
            NewCommandParameter("source", GME_PARAMETER_TYPE.TYPE_TEXT, "The source: a point data source, or c(x, y)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("radius", GME_PARAMETER_TYPE.TYPE_REAL, "The radius of view."), _
            NewCommandParameter("mode", GME_PARAMETER_TYPE.TYPE_LIST, "For a point data source, one polygon per point or one combined polygon (default INDEPENDENT); options: INDEPENDENT, UNION, INTERSECT.", IsOptional:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "An output field that takes the FID of each source point.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the source points.", IsOptional:=True))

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

        AddCommandDefinition("listintersectingfeatures", "List intersecting features", "Vector analysis", _
            "Writes to a text file, for each feature, the IDs of the features of the same or a second data source that meet it by a spatial relationship.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the input.", GetFields:=True), _
            NewCommandParameter("in2", GME_PARAMETER_TYPE.TYPE_FEATURE, "A second feature data source.", IsOptional:=True), _
            NewCommandParameter("uidfield2", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the second data source.", IsOptional:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output text file.", IsOutput:=True), _
            NewCommandParameter("linear", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "One line per pair instead of one line per feature with the count (default FALSE).", IsOptional:=True), _
            NewCommandParameter("relationship", GME_PARAMETER_TYPE.TYPE_LIST, "The spatial relationship (default INTERSECTS); options: INTERSECTS, ENVELOPEINTERSECTS, TOUCHES, OVERLAPS, CROSSES, WITHIN, CONTAINS.", IsOptional:=True))

        AddCommandDefinition("ls", "List variables", "Tools", _
            "Lists the variables defined in this session and their values.")

        AddCommandDefinition("pointdistances", "Distances between points", "Vector analysis", _
            "Writes the distances between the points of one data source, or from each point of one to each point of a second, as a list, a matrix or a summary per point, and/or each point's nearest neighbours.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the input (default FID).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("in2", GME_PARAMETER_TYPE.TYPE_POINT, "A second point data source.", IsOptional:=True), _
            NewCommandParameter("uidfield2", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the second data source (default FID).", IsOptional:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output distance table.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("format", GME_PARAMETER_TYPE.TYPE_LIST, "The distance table format (default LIST); options: LIST, MATRIX, SUMMARY.", IsOptional:=True), _
            NewCommandParameter("nn", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of nearest neighbours to write.", IsOptional:=True), _
            NewCommandParameter("nnout", GME_PARAMETER_TYPE.TYPE_FILE, "The output nearest neighbour table.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("median", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Add the median to the summary (default FALSE).", IsOptional:=True), _
            NewCommandParameter("multiplier", GME_PARAMETER_TYPE.TYPE_REAL, "Multiply every distance by this value (default 1).", IsOptional:=True))

        AddCommandDefinition("mergesampleplots", "Merge sample plots", "Vector analysis", _
            "Copies sample plots (and zones) and merges each one whose suitable habitat area is below a minimum into a neighbour chosen by a rule.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input plots (PlotArea, PrSuitHab, ArSuitHab, ZoneID fields)."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output plot data source.", IsOutput:=True), _
            NewCommandParameter("plotrule", GME_PARAMETER_TYPE.TYPE_INTEGER, "The plot merge rule: 1 the neighbour with the most suitable habitat; 2 and 3 use the suitability raster."), _
            NewCommandParameter("minplotarea", GME_PARAMETER_TYPE.TYPE_REAL, "The suitable habitat area (ArSuitHab) below which a plot is merged."), _
            NewCommandParameter("inzones", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input zones.", IsOptional:=True), _
            NewCommandParameter("outzones", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output zone data source: zones are merged only when it is given.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("zonerule", GME_PARAMETER_TYPE.TYPE_INTEGER, "The zone merge rule (as plotrule).", IsOptional:=True), _
            NewCommandParameter("minzonearea", GME_PARAMETER_TYPE.TYPE_REAL, "The suitable habitat area below which a zone is merged.", IsOptional:=True), _
            NewCommandParameter("suitability", GME_PARAMETER_TYPE.TYPE_RASTER, "The habitat suitability raster (rules 2 and 3).", IsOptional:=True))

        AddCommandDefinition("plss.dividesections", "Divide PLSS sections", "Vector analysis", _
            "Divides each section polygon into its sixteen quarter-quarter sections (QQSID, QQSAREA).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input section polygons."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POLYGON, "The output polygon data source.", IsOutput:=True), _
            NewCommandParameter("copyfields", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Copy the sections' attributes (default FALSE).", IsOptional:=True))

        AddCommandDefinition("r.deldir", "Delaunay and Dirichlet tessellation (R)", "R statistics", _
            "Writes the edges of the Delaunay triangulation and/or of the Dirichlet (Voronoi) tiles of the points, computed by R's deldir package, as lines.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source."), _
            NewCommandParameter("delaunay", GME_PARAMETER_TYPE.TYPE_LINE, "The output Delaunay edges.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("dirichlet", GME_PARAMETER_TYPE.TYPE_LINE, "The output Dirichlet edges, with the enclosing rectangle.", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("extent", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The enclosing rectangle, as c(xmin, xmax, ymin, ymax).", IsOptional:=True))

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

        AddCommandDefinition("r.sample", "Random sample of features (R)", "R statistics", _
            "Draws a random sample of features, a number or a proportion, overall, per stratum or weighted, and sets a new field to 1 for them.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("n", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of features to sample.", IsOptional:=True), _
            NewCommandParameter("proportion", GME_PARAMETER_TYPE.TYPE_REAL, "The proportion of features to sample (instead of n).", IsOptional:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The sample field (default RNDSAMP).", IsOptional:=True, IsOutput:=True), _
            NewCommandParameter("stratafield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "An integer or text field of strata, each sampled in turn.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("nstrata", GME_PARAMETER_TYPE.TYPE_INTEGER, "Sample only this many strata, picked at random.", IsOptional:=True), _
            NewCommandParameter("weightfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A numeric field of sampling weights (without strata).", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("where", GME_PARAMETER_TYPE.TYPE_TEXT, "A where clause that selects the features to sample from.", IsOptional:=True), _
            NewCommandParameter("overwrite", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Replace the sample field if it exists (default FALSE).", IsOptional:=True), _
            NewCommandParameter("verbose", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "List the records drawn (default FALSE).", IsOptional:=True))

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

        AddCommandDefinition("ripleysk", "Ripley's K", "Vector analysis", _
            "Calculates Ripley's K and L functions of the points inside each polygon, with a confidence envelope of L from random patterns, and writes them to RipleysK.csv in the output folder.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source."), _
            NewCommandParameter("poly", GME_PARAMETER_TYPE.TYPE_POLYGON, "The polygons that bound the analysis.", GetFields:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the polygons.", GetFields:=True), _
            NewCommandParameter("scale", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The distances, as c(minimum, maximum, interval) (default c(0.1, 10, 0.1)).", IsOptional:=True), _
            NewCommandParameter("iters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of random patterns for the confidence envelope (default 100).", IsOptional:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder.", IsOutput:=True))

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

        AddCommandDefinition("sampleperppointsalonglines", "Sample points perpendicular to lines", "Vector analysis", _
            "Places stations at an interval along each line and writes points on both sides of the line, perpendicular to it, at given distances.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_LINE, "The input polyline data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("uidfield", GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME, "The unique ID field of the lines, copied to the points.", GetFields:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The distance between stations along a line."), _
            NewCommandParameter("distances", GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR, "The distances of the points from the line, as c(d1, d2, ...)."), _
            NewCommandParameter("intervalfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A field with the interval for each line.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("start", GME_PARAMETER_TYPE.TYPE_REAL, "The distance of the first station from the start of the line (default random).", IsOptional:=True), _
            NewCommandParameter("linepoint", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write the station on the line too (default FALSE).", IsOptional:=True), _
            NewCommandParameter("screen", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Drop stations with a point nearer than the largest distance to earlier points or other lines (default FALSE).", IsOptional:=True), _
            NewCommandParameter("exclude", GME_PARAMETER_TYPE.TYPE_POLYGON, "Polygons in which no point may fall.", IsOptional:=True))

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

        AddCommandDefinition("shiftrotate", "Shift and rotate features", "Vector analysis", _
            "Writes the features rotated clockwise by an angle in degrees and/or shifted by a distance, constants or values from fields.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input feature data source.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FEATURE, "The output feature data source (same geometry type as the input).", IsOutput:=True), _
            NewCommandParameter("rotation", GME_PARAMETER_TYPE.TYPE_TEXT, "The clockwise rotation in degrees: a number, or a field name.", IsOptional:=True), _
            NewCommandParameter("shift", GME_PARAMETER_TYPE.TYPE_TEXT, "The shift, as c(dx, dy): two numbers, or two field names.", IsOptional:=True), _
            NewCommandParameter("pivot", GME_PARAMETER_TYPE.TYPE_LIST, "The point each feature turns about; options: UL, UR, LL, LR, CENTRE.", IsOptional:=True), _
            NewCommandParameter("globalpivot", GME_PARAMETER_TYPE.TYPE_TEXT, "One pivot for every feature: UL, UR, LL, LR or CENTRE of the dataset, or c(x, y).", IsOptional:=True), _
            NewCommandParameter("rotatefirst", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Rotate before shifting (default TRUE).", IsOptional:=True), _
            NewCommandParameter("copyfields", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Copy the attribute fields (default FALSE).", IsOptional:=True))

        AddCommandDefinition("simplify", "Simplify lines and polygons", "Vector analysis", _
            "Writes the polylines or polygons with their vertices thinned by the Douglas-Peucker algorithm.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_FEATURE, "The input polyline or polygon data source."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FEATURE, "The output data source (same geometry type as the input).", IsOutput:=True), _
            NewCommandParameter("tolerance", GME_PARAMETER_TYPE.TYPE_REAL, "The tolerance distance (larger than zero)."), _
            NewCommandParameter("copyfields", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Copy the attribute fields (default FALSE).", IsOptional:=True))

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

        AddCommandDefinition("snappoints", "Snap points to features", "Vector analysis", _
            "Writes the points, each moved onto the nearest feature within a tolerance; SNAPDST holds the distance moved (0 already on a feature, -999 not moved).", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POINT, "The input point data source."), _
            NewCommandParameter("snap", GME_PARAMETER_TYPE.TYPE_FEATURE, "The features to snap to."), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_POINT, "The output point data source.", IsOutput:=True), _
            NewCommandParameter("tolerance", GME_PARAMETER_TYPE.TYPE_REAL, "The snap tolerance distance."))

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

        AddCommandDefinition("sumlinelengthsinpolys", "Sum line lengths in polygons", "Vector analysis", _
            "Writes into a field of the polygons the total length of the lines inside each, optionally weighted by a field of the lines.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The polygon data source (updated)."), _
            NewCommandParameter("line", GME_PARAMETER_TYPE.TYPE_LINE, "The line data source.", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The output field.", IsOutput:=True), _
            NewCommandParameter("weightfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "A numeric line field to multiply each length by.", IsOptional:=True, GetFields:=True), _
            NewCommandParameter("update", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Overwrite the values of a field that already exists (default FALSE).", IsOptional:=True))

        AddCommandDefinition("simrabies3", "Stochastic SEI rabies model", "Epidemics and simulations", _
            "Runs the stochastic SEI rabies model a number of times and writes the persistence times (_persistence.csv), the summary statistics per time interval (_summary.csv) and the time series of the first ten runs (_iter<n>_timeseries.csv).", _
            NewCommandParameter("outfolder", GME_PARAMETER_TYPE.TYPE_FOLDER, "The output folder (made if it does not exist)."), _
            NewCommandParameter("outprefix", GME_PARAMETER_TYPE.TYPE_TEXT, "The prefix of the output files."), _
            NewCommandParameter("iters", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of simulation runs (default 10).", IsOptional:=True), _
            NewCommandParameter("dur", GME_PARAMETER_TYPE.TYPE_REAL, "The duration of each run."), _
            NewCommandParameter("rb", GME_PARAMETER_TYPE.TYPE_REAL, "The birth rate."), _
            NewCommandParameter("rd", GME_PARAMETER_TYPE.TYPE_REAL, "The natural death rate."), _
            NewCommandParameter("rdd", GME_PARAMETER_TYPE.TYPE_REAL, "The disease induced death rate."), _
            NewCommandParameter("rei", GME_PARAMETER_TYPE.TYPE_REAL, "The exposed to infectious rate."), _
            NewCommandParameter("rse", GME_PARAMETER_TYPE.TYPE_REAL, "The transmission rate (susceptible to exposed)."), _
            NewCommandParameter("nS", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of susceptibles."), _
            NewCommandParameter("nE", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of exposed."), _
            NewCommandParameter("nI", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of infectious."), _
            NewCommandParameter("nV", GME_PARAMETER_TYPE.TYPE_INTEGER, "The initial number of vaccinated (default 0).", IsOptional:=True), _
            NewCommandParameter("interval", GME_PARAMETER_TYPE.TYPE_REAL, "The summary time interval."), _
            NewCommandParameter("debug", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "Write a debug file (default FALSE).", IsOptional:=True))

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

        AddCommandDefinition("zonalplotselection", "Select plots by zone", "Vector analysis", _
            "For each plot type, picks a number of zones holding enough plots of that type and a number of plots in each, and sets a new field to 1 for them.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input plots (ZoneID and PlotID fields).", GetFields:=True), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The numeric plot type field.", GetFields:=True), _
            NewCommandParameter("outfield", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The new field that marks the selected plots.", IsOutput:=True), _
            NewCommandParameter("nzones", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of zones per plot type."), _
            NewCommandParameter("nplots", GME_PARAMETER_TYPE.TYPE_INTEGER, "The number of plots per zone."), _
            NewCommandParameter("replacement", GME_PARAMETER_TYPE.TYPE_BOOLEAN, "A zone may be picked for more than one plot type (default TRUE).", IsOptional:=True))

        AddCommandDefinition("zonalplotsummary", "Summarise plots by zone", "Vector analysis", _
            "Writes, for each zone and plot type, the summed plot area and the number of plots to a text file.", _
            NewCommandParameter("in", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input plots (ZoneID field).", GetFields:=True), _
            NewCommandParameter("inzones", GME_PARAMETER_TYPE.TYPE_POLYGON, "The input zones (ZoneID field)."), _
            NewCommandParameter("field", GME_PARAMETER_TYPE.TYPE_FIELDNAME, "The numeric plot type field.", GetFields:=True), _
            NewCommandParameter("out", GME_PARAMETER_TYPE.TYPE_FILE, "The output text file.", IsOutput:=True), _
            NewCommandParameter("units", GME_PARAMETER_TYPE.TYPE_TEXT, "The units of the coordinate system (default M).", IsOptional:=True), _
            NewCommandParameter("areaunits", GME_PARAMETER_TYPE.TYPE_TEXT, "The units of the areas: M2, FT2, KM2, MI2, ACRES, HECTARES (default those of the coordinate system).", IsOptional:=True))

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
