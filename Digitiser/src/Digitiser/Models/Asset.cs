/*
 * Turns a query-string request carrying digitiser JSON into an asset record held in one nested
 * dictionary and, unless the request only asks for parsing, writes it through the Postgres and
 * carto handlers. ProcessCall picks a path from the CallJson text. The full path runs ParseCall,
 * which first calls ParseData to decode the query, merge per-company settings from K-config.txt
 * and fold in the digitiser JSON through addAttribute and ParseJArray. It then builds PostGIS SQL
 * for the geometry with CalculateGeom, redirects the target table with CheckSourceFile and, for
 * inspections, adds a period with FindPeriod. Every step reads and writes the shared assetData
 * dictionary, whose "data" entry holds the column values, so ParseData must run first.
 */
namespace Digitiser.Models
{
    using Newtonsoft.Json;
    using Newtonsoft.Json.Converters;
    using Newtonsoft.Json.Linq;
    using Reflection.Models;
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Configuration;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Web;
    using System.Text.RegularExpressions;
    using Digitiser.Helper_Classes;

    /// <summary>
    /// The class that represents the K-Portal asset
    /// </summary>
    public class Asset
    {
        /// <summary>
        /// A dictionary to contain the properties of a K-Portal asset
        /// </summary>
        private Dictionary<string, object> assetData = new Dictionary<string, object>();

        /// <summary>
        /// Hands out the live assetData dictionary itself, so callers see and can change the same
        /// keys the parsing steps fill: top-level settings such as srid and postgrestable, plus the
        /// nested "data" dictionary of column values.
        /// </summary>
        public Dictionary<string, object> Data
        {
            get
            {
                return this.assetData;
            }
        }

        /// <summary>
        /// Raw request text in query-string form. It must be set before ProcessCall, which tests it
        /// for routing keywords. ParseData rewrites it in place while escaping ampersands, so
        /// afterwards it no longer equals the received text.
        /// </summary>
        public string CallJson { get; set; }
       
        /// <summary>
        /// The log file
        /// </summary>
        private string logFile = DateTime.Now.ToString("ddMMyyyyHHmmssfff");


        /// <summary>
        /// Add the JSON attributes to the dictionary
        /// </summary>
        /// <param name="attribute">The attribute to add</param>
        private void addAttribute(JProperty attribute)
        {
            // ParseData stores the "data" dictionary and the parsedigitiserjson flag before
            // calling this, so both lookups here depend on that order.
            Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];

            // Nested values go through ParseJArray; plain scalars fall to the else branch and are
            // stored as the JToken itself.
            if (attribute.Value.GetType() == typeof(JArray) || attribute.Value.GetType() == typeof(JObject))
            {
                // Matches the text Json.NET produces for an empty points property, so a feature
                // with no coordinates stops here before any geometry is attempted.
                if (attribute.ToString() == "\"points\": []")
                    throw new Exception("No points defined");

                var parsedValues = this.ParseJArray(attribute);



                // The "data" attribute keeps its raw token under "json", which
                // ExtractProjectfromJSON and GetNextCompanyId read later; its jobname replaces the
                // one taken from the query.
                if (attribute.Name == "data")
                {
                    data.Add("json", attribute.Value);
                    if (parsedValues.ContainsKey("jobname")) data["jobname"] = parsedValues["jobname"];
                    // Only when the company's K-config.txt sets PARSEDIGITISERJSON are the inner
                    // fields also spread into the column values. Each is lowercased and cut at the
                    // first bar, so "Red|2" is stored as "Red", overwriting any same-named value
                    // from the query.
                    if ((bool)this.assetData["parsedigitiserjson"])
                    {
                        foreach (KeyValuePair<string, object> kvp in parsedValues)
                        {
                            string key = kvp.Key.ToLower();
                            string value = kvp.Value.ToString().Split('|')[0];
                            if (data.ContainsKey(key))
                                data[key] = value;
                            else
                                data.Add(key, value);
                        }
                    }
                }
                else
                {
                    // Other nested attributes, such as points, are kept as the parsed dictionary;
                    // Add throws if the same lowercased name was already stored.
                    data.Add(attribute.Name.ToLower(), parsedValues);
                    this.assetData["data"] = data;
                }
            }
            else
            {
                // Scalars overwrite an existing column of the same lowercased name, so a digitiser
                // "Project" value would replace the query's project.
                if (data.ContainsKey(attribute.Name.ToLower()))
                    data[attribute.Name.ToLower()] = attribute.Value;
                else
                    data.Add(attribute.Name.ToLower(), attribute.Value);
            }
        }

        /// <summary>
        /// Parse JArrays
        /// </summary>
        /// <param name="attributes">The JArray to parse</param>
        /// <returns>A dictionary containing the parsed data</returns>
        private Dictionary<string, object> ParseJArray(JProperty attributes)
        {
            Dictionary<string, object> dictionary = new Dictionary<string, object>();
            int pointCounter = 0;
            // The value is re-parsed from its text and walked child by child: an object yields its
            // JProperty children, and an array yields its elements.
            foreach (JToken item in JToken.Parse(attributes.Value.ToString()))
            {
                // Array elements that are objects become numbered sub-dictionaries. Each property
                // value is kept as text, so a nested object such as eastnorth arrives as JSON text
                // that the geometry methods parse again. Example: points
                // [{lat:1,lng:2},{lat:3,lng:4}] gives
                // {"0":{lat:"1",lng:"2"},"1":{lat:"3",lng:"4"}}.
                if (item.GetType() == typeof(JArray) || item.GetType() == typeof(JObject))
                {
                    Dictionary<string, object> subdictionary = new Dictionary<string, object>();
                    foreach (JProperty subitem in JToken.Parse(item.ToString()))
                    {
                        subdictionary.Add(subitem.Name.ToLower(), subitem.Value.ToString());
                    }

                    // The counter only advances for object elements, so keys run 0, 1, 2 in
                    // element order.
                    dictionary.Add(pointCounter.ToString(), subdictionary);
                    pointCounter++;
                }
                else
                {
                    // Reached for the properties of an object value. Because of the cast, array
                    // elements must be objects, since a scalar element is not a JProperty.
                    JProperty castedItem = (JProperty)item;
                    dictionary.Add(castedItem.Name.ToLower(), castedItem.Value.ToString());
                }
            }

            return dictionary;
        }

        /// <summary>
        /// Parse the HTTP request and convert it to an asset
        /// </summary>
        private void ParseData()
        {
            // When msgID= appears more than once, everything from the first "&msgID=" onward is
            // dropped, keeping only the text before it.
            int count = Regex.Matches(this.CallJson, "msgID=").Count;
            if (count > 1)
            {
                int firstIndex = this.CallJson.IndexOf("&msgID=");
                this.CallJson = this.CallJson.Substring(0, firstIndex);
            }

            // For requests mentioning roscom, the ampersands before the lng and lat pairs are
            // rewritten as %26, so ParseQueryString keeps them inside the enclosing value instead
            // of starting new keys.
            if (CallJson.ToLower().Contains("roscom"))
            {
                CallJson = this.CallJson.Replace("100&lng", "00%26lng").Replace("&lat=", "%26lat=").Replace(",{\"points\":[],\"type\":\"Point\"}", "");
            }

            // This label holds "&/or", which the spaced-ampersand escape below would not catch, so
            // the whole phrase is rewritten with "and" before parsing.
            if (CallJson.ToLower().Contains("regulatory & warning (blue &/or red)"))
            {
                CallJson = this.CallJson.Replace("Regulatory & Warning (Blue &/or Red)", "Regulatory and Warning (Blue and/or Red)");
            }

            // Empty Point entries are removed from the digitiser JSON, so only geometry entries
            // with coordinates remain.
            CallJson = this.CallJson.Replace(",{\"points\":[],\"type\":\"Point\"}", "");
            // A spaced ampersand is kept as part of a value: "a=Red & Blue&b=1" parses to a = "Red
            // & Blue" rather than a = "Red " plus a stray key.
            CallJson = this.CallJson.Replace(" & ", " %26 ");
            // ParseQueryString looks keys up ignoring case, which is why "msgid" finds msgID and
            // "fielduser" finds fieldUser. It also URL-decodes values, turning each %26 back into
            // an ampersand.
            NameValueCollection nameValueCollection = HttpUtility.ParseQueryString(CallJson);

            // msgid sits at the top level of assetData beside the settings, not among the column
            // values, and is null when absent.
            assetData.Add("msgid", nameValueCollection["msgid"]);
            Dictionary<string, object> data = new Dictionary<string, object>();

            var company = nameValueCollection["company"];

            // An absent or empty company stops parsing, since every config file path below is
            // built from it.
            if (company == null || company == "")
                throw new Exception("No company defined");

            data.Add("company", company);
            data.Add("project", nameValueCollection["project"]);
            // featclass comes from the formname parameter; ParseCall and ProcessCall branch on it
            // later.
            data.Add("featclass", nameValueCollection["formname"]);
            data.Add("isdeleted", false);

            // A missing or empty foid gets a new GUID, so every parsed asset carries an
            // identifier.
            data.Add("foid", (nameValueCollection["foid"] != null && nameValueCollection["foid"] != "" ? (nameValueCollection["foid"]) : Guid.NewGuid().ToString()));
            data.Add("fielduser", nameValueCollection["fieldUser"]);


            var jobname = nameValueCollection["jobname"];
            // Per-company setting: when true, a jobname list such as "J1~J2" keeps only "J1".
            bool multipleJobAssignments = Convert.ToBoolean(KPortal.GetConfigSetting(company, "MultipleJobAssignments"));

            if (multipleJobAssignments)
            {
                var firstJobName = jobname?.Split('~').FirstOrDefault();
                data.Add("jobname", firstJobName);
            }
            else
                data.Add("jobname", jobname);


            DateTime kcapdate;
            // TryParse follows the server's current culture. A missing or unparseable kcapdate
            // falls back to the current local time, and kcapdate is then written in dd/MMM/yyyy
            // HH:mm:ss form.
            if (DateTime.TryParse(nameValueCollection["kcapdate"], out kcapdate))
            {
                data.Add("date", kcapdate.Date);
                data.Add("time", kcapdate.TimeOfDay);
                data.Add("kcapdate", nameValueCollection["kcapdate"]);
            }
            else
            {
                data.Add("date", DateTime.Now.Date);
                data.Add("time", DateTime.Now.TimeOfDay);
                data.Add("kcapdate", DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss"));
            }

            data.Add("lastedit", DateTime.Now.ToString());
            // Editable defaults to true when the parameter is absent; a value other than true or
            // false makes Convert.ToBoolean throw.
            data.Add("editable", (nameValueCollection["editable"] != null ? Convert.ToBoolean(nameValueCollection["editable"]) : true));
            data.Add("deletable", "True");
            data.Add("syncstatus", "1");


            // Defaults that the company's K-config.txt may override below. They must exist before
            // addAttribute and the geometry methods read them.
            this.assetData.Add("parsedigitiserjson", false);
            this.assetData.Add("usenortheastings", false);
            this.assetData.Add("needsxyupdating", "");
            this.assetData.Add("srid", 27700);
            string konfigPath = System.Configuration.ConfigurationManager.AppSettings["MasterConsoleDataPath"] + data["company"] + @" K-Matic\K-config.txt";
            if (File.Exists(konfigPath))
            {
                // The file may hold bare comma-separated JSON pairs. Outer commas are trimmed, and
                // braces are added when the text neither starts with { nor ends with }, so
                // "USENORTHEASTING":true, becomes {"USENORTHEASTING":true}.
                string fileContent = System.IO.File.ReadAllText(konfigPath).TrimStart(',').TrimEnd(',');
                if (!fileContent.StartsWith("{") & !fileContent.EndsWith("}"))
                    fileContent = "{" + fileContent + "}";

                // Key lookups on the JObject are case-sensitive, so only these exact spellings
                // override the defaults; the boolean casts throw if those values are not booleans.
                JObject konfig = Newtonsoft.Json.JsonConvert.DeserializeObject<JObject>(fileContent);
                if (konfig.ContainsKey("PARSEDIGITISERJSON"))
                    this.assetData["parsedigitiserjson"] = (bool)konfig["PARSEDIGITISERJSON"];
                if (konfig.ContainsKey("USENORTHEASTING"))
                    this.assetData["usenortheastings"] = (bool)konfig["USENORTHEASTING"];
                if (konfig.ContainsKey("NeedsXYUpdating"))
                    this.assetData["needsxyupdating"] = konfig["NeedsXYUpdating"];
                if (konfig.ContainsKey("SRID"))
                    this.assetData["srid"] = konfig["SRID"];
            }

            // The column dictionary is stored before the digitiser JSON is walked, because
            // addAttribute fetches it from assetData.
            this.assetData.Add("data", data);
            // digitiserjson is required. Outer square brackets are trimmed so a one-element array
            // parses as its object, whose top-level properties are then merged one by one.
            var digitiserJson = nameValueCollection["digitiserjson"].Trim();
            digitiserJson = digitiserJson.TrimStart('[').TrimEnd(']');

            dynamic digitiserObject = JsonConvert.DeserializeObject(digitiserJson);

            foreach (JProperty attribute in (JToken)digitiserObject)
            {
                this.addAttribute(attribute);
            }


            this.assetData["postgresschema"] = "kglobal";
            this.assetData.Add("postgresprimarykey", "gid");
            this.assetData.Add("postgresfoidfield", "foid");
            this.assetData.Add("cartoprimarykey", "cartodb_id");
            this.assetData.Add("cartofoidfield", "foid");

            // Re-read after addAttribute. From here on, type and json are required keys, so
            // digitiser JSON without a type or without a nested data object throws
            // KeyNotFoundException.
            data = (Dictionary<string, object>)this.assetData["data"];

            // AREA and LINEAR get their own tables, and anything else, POINT included, uses
            // tblasset; CheckSourceFile may later replace these choices.
            string assetType = data["type"].ToString().ToUpper();
            switch (assetType)
            {
                case "AREA":
                    this.assetData.Add("postgrestable", "tblasset_area");
                    this.assetData.Add("cartotable", "tblasset_area");
                    break;
                case "LINEAR":
                    this.assetData.Add("postgrestable", "tblasset_line");
                    this.assetData.Add("cartotable", "tblasset_line");
                    break;
                default:
                    this.assetData.Add("postgrestable", "tblasset");
                    this.assetData.Add("cartotable", "tblasset");
                    break;
            }


            //KM-2898 Move Project From Desktop Digitiser json to root
            var projectname = ExtractProjectfromJSON(company, (JObject)data["json"]);
            // A project inside the digitiser's data JSON takes precedence over the query's project
            // parameter; an empty result leaves the query value in place.
            if (projectname != "")
            {
                data["project"] = projectname;
            }


            //KM-2830 scheduling
            data["json"] = GetNextCompanyId(company, data["json"].ToString());


        }


        /// <summary>
        /// Returns the data JSON parsed as a JObject. When the text contains the !NEXTCOMPANYID
        /// marker, it is first passed as the jsontext parameter to a reflection command named
        /// "Next" + company + "CompanyId", and the returned string replaces it, so that string must
        /// itself be valid JSON.
        /// </summary>
        private JObject GetNextCompanyId(string company, string data)
        {
            if (data.Contains("!NEXTCOMPANYID"))
            {
                ReflectionCommand command = new ReflectionCommand();
                command.Command = "Next" + company + "CompanyId";
                JObject parameters = new JObject();
                parameters.Add(new JProperty("jsontext", data));
                command.Parameters = new JArray(parameters);
                data = ReflectionCommandRunner.RunCommandWithParameters<string>(command);
            }
            return JsonConvert.DeserializeObject<JObject>(data);
        }


        private string ExtractProjectfromJSON(string company, JObject data)
        {
            string projectname = "";
            // The text test is a quick early exit; ContainsKey is the exact, case-sensitive test
            // for a top-level key, since the word could also appear inside nested values.
            if (!data.ToString().Contains("project")) return "";
            if (!data.ContainsKey("project")) return "";
            var projectvalue = data["project"].ToString();
            if (projectvalue != null)
            {
                projectname = projectvalue;
            }
            return projectname;
        }

        /// <summary>
        /// Get the Geometry for a point feature class
        /// </summary>
        /// <returns>The PostGIS SQL command to create the geometry</returns>
        private string GetPointString()
        {
            JsonSerializerSettings settings = new JsonSerializerSettings();
            settings.ContractResolver = new LowercaseContractResolver();
            Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];
            Dictionary<string, object> pointsList = (Dictionary<string, object>)data["points"];
            // Only the first entry of points is used. ParseJArray stored eastnorth as JSON text,
            // which is parsed here, so the key must be present even when lng and lat are what end
            // up being used.
            Dictionary<string, object> point = (Dictionary<string, object>)pointsList.First().Value;
            var srid = this.assetData["srid"];
            //User needs to make sure the data is null not empty
            JObject eastnorth = JsonConvert.DeserializeObject<JObject>(point["eastnorth"].ToString(), settings);
            string geomString = "";
            // Easting/northing is used only when USENORTHEASTING is on and the first point's x and
            // y are both nonzero; && short-circuits, so x and y are read only when the flag is
            // set. The coordinates are tagged with the configured srid and transformed to 4326.
            // For example, x 530000, y 180000 and srid 27700 give
            // ST_Transform(ST_SetSRID(ST_Point(530000,180000), 27700),4326). Otherwise lng and lat
            // are tagged as 4326 directly.
            if ((bool)this.assetData["usenortheastings"] && (decimal)eastnorth["x"] != decimal.Zero && (decimal)eastnorth["y"] != decimal.Zero)
            {
                geomString = string.Format("ST_Transform(ST_SetSRID(ST_Point({0},{1}), " + srid + "),4326)", FormatCoordinate(eastnorth["x"]), FormatCoordinate(eastnorth["y"]));            
            }
            else
                geomString = string.Format("ST_SetSRID(ST_Point({0},{1}), 4326)", FormatCoordinate(point["lng"]), FormatCoordinate(point["lat"]));


            // A non-empty NeedsXYUpdating setting copies eastnorth values into columns; point
            // features are the only ones that reach UpdateXY.
            string updating = this.assetData["needsxyupdating"].ToString();
            if (updating != "") UpdateXY();

            return geomString;
        }

        /// <summary>
        /// Get the geometry for an area feature
        /// </summary>
        /// <returns>The PostGIS SQL command to create the geometry</returns>
        private string GetAreaString()
        {
            Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];
            Dictionary<string, object> pointsList = (Dictionary<string, object>)data["points"];
            Dictionary<string, object> point = (Dictionary<string, object>)pointsList.First().Value;
            JObject eastnorth = JsonConvert.DeserializeObject<JObject>(point["eastnorth"].ToString());
            var srid = this.assetData["srid"];
            // At least three vertices are required. The ring is then closed by repeating the first
            // point, so A,B,C becomes LINESTRING(A,B,C,A), the closed form ST_MakePolygon needs.
            if (pointsList.Count < 3)
                throw new Exception("Invalid area feature");

            string geomString = "";
            // The branch is decided by the first point alone; in the easting branch, every
            // vertex's eastnorth is then parsed and used.
            if ((bool)this.assetData["usenortheastings"] && (decimal)eastnorth["x"] != decimal.Zero && (decimal)eastnorth["y"] != decimal.Zero)
            {
                geomString = "ST_Transform(ST_SetSRID(ST_MakePolygon('LINESTRING(";

                foreach (KeyValuePair<string, object> item in pointsList)
                {
                    Dictionary<string, object> pointFeature = (Dictionary<string, object>)item.Value;
                    JObject eastnorthFeature = JsonConvert.DeserializeObject<JObject>(pointFeature["eastnorth"].ToString());
                    geomString += FormatCoordinate(eastnorthFeature["x"]) + " " + FormatCoordinate(eastnorthFeature["y"]) + ",";
                }

                geomString += FormatCoordinate(eastnorth["x"]) + " " + FormatCoordinate(eastnorth["y"]) + ",";
                // The trailing comma is trimmed before the closing parentheses, and the srid is
                // written into the SQL text as its string form.
                geomString = geomString.TrimEnd(',') + ")'), " + srid + "),4326)";
            }
            else
            {
                geomString = "ST_SetSRID(ST_MakePolygon('LINESTRING(";

                foreach (KeyValuePair<string, object> item in pointsList)
                {
                    Dictionary<string, object> pointFeature = (Dictionary<string, object>)item.Value;
                    geomString += FormatCoordinate(pointFeature["lng"]) + " " + FormatCoordinate(pointFeature["lat"]) + ",";
                }

                geomString += FormatCoordinate(point["lng"]) + " " + FormatCoordinate(point["lat"]) + ",";
                geomString = geomString.TrimEnd(',') + ")'),4326)";
            }
            return geomString;
        }

        /// <summary>
        /// Get the geometry for a linear feature
        /// </summary>
        /// <returns>The PostGIS SQL command to create the geometry</returns>
        private string GetLineString()
        {
            Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];
            Dictionary<string, object> pointsList = (Dictionary<string, object>)data["points"];
            Dictionary<string, object> point = (Dictionary<string, object>)pointsList.First().Value;
            //User needs to make sure the data is null not empty
            JObject eastnorth = JsonConvert.DeserializeObject<JObject>(point["eastnorth"].ToString());
            var srid = this.assetData["srid"];
            // Two vertices suffice for a line, and the path is left open, unlike GetAreaString:
            // A,B becomes LINESTRING(A,B).
            if (pointsList.Count < 2)
                throw new Exception("Invalid linear feature");

            string geomString = "";
            if ((bool)this.assetData["usenortheastings"] && (decimal)eastnorth["x"] != decimal.Zero && (decimal)eastnorth["y"] != decimal.Zero)
            {
                geomString = "ST_Transform(ST_SetSRID(ST_GeomFromText('LINESTRING(";

                foreach (KeyValuePair<string, object> item in pointsList)
                {
                    Dictionary<string, object> pointFeature = (Dictionary<string, object>)item.Value;
                    JObject eastnorthFeature = JsonConvert.DeserializeObject<JObject>(pointFeature["eastnorth"].ToString());
                    geomString += FormatCoordinate(eastnorthFeature["x"]) + " " + FormatCoordinate(eastnorthFeature["y"]) + ",";
                }

                geomString = geomString.TrimEnd(',') + ")'), " + srid + "),4326)";
            }
            else
            {
                geomString = "ST_SetSRID(ST_GeomFromText('LINESTRING(";

                foreach (KeyValuePair<string, object> item in pointsList)
                {
                    Dictionary<string, object> pointFeature = (Dictionary<string, object>)item.Value;
                    geomString += FormatCoordinate(pointFeature["lng"]) + " " + FormatCoordinate(pointFeature["lat"]) + ",";
                }

                geomString = geomString.TrimEnd(',') + ")'),4326)";
            }

            return geomString;
        }


        /// <summary>
        /// Convert a coordinate value to its numeric text form for use in geometry SQL
        /// </summary>
        /// <param name="value">The coordinate value</param>
        /// <returns>The coordinate as an invariant numeric string</returns>
        private static string FormatCoordinate(object value)
        {
            // JSON tokens are cast directly; anything else, such as the text ParseJArray stored,
            // is parsed as a Float-style invariant number, so "-0.12" and "1E-05" become -0.12 and
            // 0.00001. Invariant formatting keeps a dot as the decimal mark, which matters because
            // commas separate vertices in the SQL.
            JToken token = value as JToken;
            decimal number = token != null
                ? (decimal)token
                : decimal.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture);
            return number.ToString(CultureInfo.InvariantCulture);
        }


        /// <summary>
        /// Update x and y
        /// </summary>
        private void UpdateXY()
        {
            Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];
            Dictionary<string, object> pointsList = (Dictionary<string, object>) data["points"];
            Dictionary<string, object> point = (Dictionary<string, object>) pointsList.First().Value;
            JObject eastnorth = JsonConvert.DeserializeObject<JObject>(point["eastnorth"].ToString());

            string updating = this.assetData["needsxyupdating"].ToString();

            if (updating != "")
            {
                // The setting is a comma list of source=target pairs. "x=easting,y=northing" adds
                // data["easting"] from eastnorth x and data["northing"] from eastnorth y. Each
                // pair needs an '=', and Add throws if the target column already exists.
                var values = updating.Split(',');
                foreach (var mapping in values)
                {
                    var names = mapping.Split('=');
                    data.Add(names[1], eastnorth[names[0]]);
                }
            }
        }


        /// <summary>
        /// Call the appropriate methods to calculate this assets geometry
        /// </summary>
        /// <returns>The geometry as a SQL string</returns>
        private string CalculateGeom()
        {
            Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];

            // geom is added with Add, so this runs once per asset. A type other than POINT, AREA
            // or LINEAR gets no geom, and the method returns an empty string in every case.
            switch (data["type"].ToString().ToUpper())
            {
                case "POINT":
                    data.Add("geom", this.GetPointString());
                    break;
                case "AREA":
                    data.Add("geom", this.GetAreaString());
                    break;
                case "LINEAR":
                    data.Add("geom", this.GetLineString());
                    break;
            }

            return "";
        }

        public Periods GetFrequencies(string Company)
        {
            // Reads the company's K-Periods.txt under MasterConsoleDataPath as a Periods object; a
            // missing file yields a default-constructed Periods.
            string PeriodsFile = ConfigurationManager.AppSettings["MasterConsoleDataPath"] + Company + @" K-Matic\K-Periods.txt";
            if (File.Exists(PeriodsFile))
            {
                string fileContent = System.IO.File.ReadAllText(PeriodsFile);
                return JsonConvert.DeserializeObject<Periods>(fileContent);
            }
            else
                return new Periods();
        }


        /// <summary>
        /// check for digitiser sources and move asset to actual source table
        /// </summary>
        private void CheckSourceFile()
        {
            // Runs after ParseData, so the table and foid keys it overrides already exist.
            Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];

            string sourceFile = string.Format(ConfigurationManager.AppSettings["MasterConsoleDataPath"] + @"{0} K-matic\DesktopData\k-sources.txt", data["company"]);
            if (File.Exists(sourceFile))
            {
                string fileContent = System.IO.File.ReadAllText(sourceFile);
                // The file is split as text rather than parsed as JSON. Line breaks are removed,
                // the text is split at every brace into sections, each section at quote-comma into
                // entries, and each entry at ':' into name and value. Only the text between the
                // first and second colon survives as the value, and quotes are stripped from
                // values only.
                string newfile = fileContent.Replace("\r\n", "");
                string[] sects = newfile.Split(new char[] { '}', '{' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (string section in sects)
                {
                    string[] linedata = section.Replace("\r\n", "").Split(new string[] { "\"," }, StringSplitOptions.RemoveEmptyEntries);
                    Dictionary<string, string> kfield = new Dictionary<string, string>();
                    foreach (string line in linedata)
                    {
                        string[] keyValue = line.Replace("\r\n", "").Split(':');
                        // Fragments whose name part is three characters or fewer are skipped; a
                        // repeated name within one section makes Add throw.
                        if (keyValue[0].Length > 3)
                        {
                            kfield.Add(keyValue[0].ToLower(), keyValue[1].ToLower().Replace("\"", ""));
                        }
                    }
                    if (kfield.Count > 0)
                    {
                        // A match needs a "formname" column, which only an attribute of that name
                        // in the digitiser JSON supplies, equal ignoring case to the section's
                        // class.
                        if (kfield.ContainsKey("class") & data.ContainsKey("formname"))
                        {
                            if (kfield["class"].ToLower() == data["formname"].ToString().ToLower())
                            {
                                // sourcetable must be written as schema.table. A matching section
                                // redirects both the Postgres and carto targets and uses
                                // sourcefoid as the foid field for both; a missing key in the
                                // section throws.
                                string[] schemaAndTable = kfield["sourcetable"].Split('.');
                                this.assetData["postgresschema"] = schemaAndTable[0];
                                this.assetData["postgrestable"] = schemaAndTable[1];
                                this.assetData["postgresfoidfield"] = kfield["sourcefoid"];
                                this.assetData["cartotable"] = kfield["cartopointtable"];
                                this.assetData["cartofoidfield"] = kfield["sourcefoid"];
                                // sourceinspection is added rather than set, so a second matching
                                // section throws here.
                                this.assetData.Add("sourceinspection", kfield["sourceinspection"]);
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Call this method if ES_Inspection
        /// </summary>
        private void FindPeriod()
        {
            Dictionary<string, object> data = (Dictionary<string, object>)assetData["data"];
            string company = data["company"].ToString();
            // The company's periods are searched for the "12 Months" entry, and its Period is
            // stored as the period column.
            Periods periods = GetFrequencies(company);
            PeriodDetails period = Periods.FindPeriod(periods, "12 Months");

            data.Add("period", period.Period);
            assetData["data"] = data;
        }


        /// <summary>
        /// Parse the call, but don't insert it to the DB
        /// </summary>
        /// <returns>Whether or not the method was successful</returns>
        public bool ParseCall()
        {
            // The order matters: CalculateGeom needs the points, type and settings ParseData
            // stores, and CheckSourceFile overrides the table keys ParseData chose. The method
            // either returns true or throws.
            this.ParseData();
            Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];
            this.CalculateGeom();
            this.CheckSourceFile();

            // The featclass comparison ignores case; only es_inspection assets get a period.
            if (data["featclass"].ToString().ToLower() == "es_inspection")
                FindPeriod();

            return true;
        }

        /// <summary>
        /// Process the call
        /// </summary>
        /// <returns>Whether or not the process was successful</returns>
        public bool ProcessCall()
        {
            // Routing depends on keywords in the lowercased raw text. addtojson parses without
            // inserting. addsimpleasset and one fixed tracker address store only a placeholder
            // company and a new foid, without parsing. Anything else is parsed and inserted.
            if (this.CallJson.ToLower().Contains("addtojson"))
            {
                ParseCall();
            }
            else if (this.CallJson.ToLower().Contains("addsimpleasset"))
            {
                Dictionary<string, object> data = new Dictionary<string, object>();
                data["company"] = "AddSimpleAsset";
                data["foid"] = Guid.NewGuid().ToString();
                data["data"] = "";
                assetData["data"] = data;
            }
            else if (this.CallJson.ToLower() == "https://assets.example/tracker/addassetmobile")
            {
                Dictionary<string, object> data = new Dictionary<string, object>();
                data["company"] = "Delme";
                data["foid"] = Guid.NewGuid().ToString();
                data["data"] = "";
                assetData["data"] = data;
            }
            else
            {
                this.ParseCall();
                Dictionary<string, object> data = (Dictionary<string, object>)this.assetData["data"];

                string featureClass = data["featclass"].ToString();

                // This either returns true or throws, so an unknown field user ends the call with
                // an exception rather than false.
                bool isValidFieldUser = CheckFieldUserIsValid(data);
                bool processCall = true;

                // JobSummary features are inserted only if the company's k-config under
                // MasterConsoleDataPath enables ProcessJobSummary; without that file they are
                // inserted.
                if (featureClass == "JobSummary")
                {
                    string filePath = string.Format(ConfigurationManager.AppSettings["MasterConsoleDataPath"] + @"{0} K-matic\k-config.txt", data["company"]);
                    if (File.Exists(filePath))
                    {
                        string fileContent = System.IO.File.ReadAllText(filePath);
                        // Unlike ParseData, this brace wrap tests only the leading brace and does
                        // not trim commas.
                        string actualFileContent = fileContent.Trim().StartsWith("{") ? fileContent : "{" + fileContent + "}";
                        dynamic jsonObject = JsonConvert.DeserializeObject(actualFileContent);
                        processCall = Convert.ToBoolean(jsonObject["ProcessJobSummary"]);
                    }
                }

                if (processCall && isValidFieldUser)
                {
                    Postgres.PostgresHandler postgresHandler = new Postgres.PostgresHandler();
                    // A failed Postgres insert returns false before the carto insert; the carto
                    // handler's result does not change the return value.
                    if (!postgresHandler.InsertAsset(this.assetData))
                    {
                        return false;
                    }

                    Carto.CartoHandler cartoHandler = new Carto.CartoHandler();
                    cartoHandler.InsertAsset(this.assetData);
                }
            }
            return true;
        }

        private static bool CheckFieldUserIsValid(Dictionary<string, object> data)
        {
            bool isValidFieldUser = false;

            // Reads the company's k-config under KPortalDataPath, a different root from the
            // MasterConsoleDataPath files; a missing file throws.
            string filePath = string.Format(ConfigurationManager.AppSettings["KPortalDataPath"] + "\\{0}\\k-config.txt", data["company"]);
            if (File.Exists(filePath))
            {
                string fileContent = System.IO.File.ReadAllText(filePath);
                dynamic jsonObject = JsonConvert.DeserializeObject(fileContent);
                bool CheckFieldUser = Convert.ToBoolean(jsonObject["DigitiseCheckFieldUser"]);

                // When DigitiseCheckFieldUser is set, the user is valid only if K-Users holds
                // <fielduser>.txt. A null field user fails the test, since comparing the lifted
                // null result with zero gives false, and so throws.
                if (CheckFieldUser)
                {
                    string FieldUserFile = string.Format(ConfigurationManager.AppSettings["KPortalDataPath"] + "\\{0}\\K-Users\\{1}", data["company"], data["fielduser"]);
                    // The field user names a file in K-Users; a name holding a path reaches no user.
                    if (data["fielduser"]?.ToString().IndexOfAny(new[] { '\\', '/' }) < 0 && File.Exists(FieldUserFile + ".txt"))
                        isValidFieldUser = true;
                    else
                        throw new Exception("Error fielduser doesn't exist in K-Users");
                }
                else
                    isValidFieldUser = true;
            }
            else
            {
                throw new Exception("K-Portal K-Config.txt not found");
            }

            // Every path either reaches here with true or throws.
            return isValidFieldUser;
        }
    }
}
