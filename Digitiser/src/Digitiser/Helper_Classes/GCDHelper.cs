/*
 * Builds and enriches asset records held as string dictionaries keyed by field names such as
 * _CLASS, _FOID, id and _GEOM. GeneratePotToPropertiesAssets turns each pot into a LINESTRING
 * connector to the asset its property_id names. The AddExtra* methods seed default fields, and
 * CheckForAssetGEOMLink then overwrites trench defaults with values derived from assets whose
 * vertices coincide with the trench's. Geometry text is reduced by getCoords and split by
 * GenerateLinesFromGEOM into Point pairs measured with plain Euclidean distance. The seeding
 * methods use Add, which throws on an existing key, so AddExtraTrenchFields must run once per
 * trench and before a duct pass, since that pass sets Length and other keys by indexer.
 */
using Digitiser.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Digitiser.Helper_Classes
{
    public static class GCDHelper
    {
        /// <summary>
        /// Every asset must carry _CLASS, every pot property_id and every asset id, or the indexers
        /// throw KeyNotFoundException. If no _CLASS contains "properties" in any case, the result
        /// is empty even when pots exist.
        /// </summary>
        public static List<Dictionary<string, string>> GeneratePotToPropertiesAssets(List<Dictionary<string, string>> assets, bool verifiedGCD)
        {
            List<Dictionary<string, string>> assetsToGenerate = new List<Dictionary<string, string>>();

            // The properties count only gates the method; the lookup below does not restrict
            // matches to properties.
            var countOfProperties = assets.Where(x => x["_CLASS"].ToLower().Contains("properties")).Count();
            if (countOfProperties == 0) return assetsToGenerate;

            var justPots = assets.Where(x => x["_CLASS"].ToLower().Contains("pots"));
            foreach (var potAsset in justPots)
            {
                // The match is against every asset's id, not just properties. A pot whose
                // property_id matches nothing gets no line.
                var propertyToConvertTo = assets.Where(x => x["id"] == potAsset["property_id"]).FirstOrDefault();
                if (propertyToConvertTo == null)
                {
                    continue;
                }
                var propAsSpecAsset = GenPotToPropAsset(potAsset, propertyToConvertTo, verifiedGCD);
                assetsToGenerate.Add(propAsSpecAsset);
            }

            return assetsToGenerate;
        }

        /// <summary>
        /// The _FOID is the pot's class, "To" and the property_id, so "Pots" with property_id "42"
        /// gives "PotsTo42", and two pots of one class pointing at one asset get the same _FOID.
        /// </summary>
        private static Dictionary<string, string> GenPotToPropAsset(Dictionary<string, string> pot, Dictionary<string, string> assetToConnectTo, bool verifiedGCD)
        {
            var propAsSpecAsset = new Dictionary<string, string>();

            propAsSpecAsset.Add("_FOID", pot["_CLASS"] + "To" + pot["property_id"]);

            // VD and CD mirror the prefixes CreateFOID applies, chosen by the same verifiedGCD
            // flag.
            if (verifiedGCD)
            {
                propAsSpecAsset.Add("_CLASS", "VD-PotToProperty");
            }
            else
            {
                propAsSpecAsset.Add("_CLASS", "CD-PotToProperty");
            }

            var potCoords = getCoords(pot["_GEOM"]);
            var propertyCoords = getCoords(assetToConnectTo["_GEOM"]);

            // The pot's coordinate text comes first, so POINT(1 2) and POINT(3 4) give
            // LINESTRING(1 2,3 4), running from pot to property.
            var coords = $"{potCoords},{propertyCoords}";

            var geom = $"LINESTRING({coords})";
            propAsSpecAsset.Add("_GEOM", geom);

            return propAsSpecAsset;
        }

        /// <summary>
        /// Keys written onto asset dictionaries by the methods below; AssetTypeFieldName is only
        /// read, to detect the "DUCTS-4" type.
        /// </summary>
        public static readonly string MixedDuctsTypeFieldName = "MixedDucts";
        public static readonly string DuctTypeFieldName = "DuctType";
        public static readonly string SurfaceTypeFieldName = "SurfaceType";
        public static readonly string LengthFieldName = "Length";
        public static readonly string DepthFieldName = "Depth";
        public static readonly string VoltageFieldName = "Voltage";
        public static readonly string AssetIdFieldName = "AssetId";
        public static readonly string ExtraMultiDuctCountFieldName = "ExtraMultiDuctCount";
        public static readonly string AssetTypeFieldName = "assettype";
        public static readonly string ReinstatementTypeFieldName = "ReinstatmentType";
        public static readonly string RoadCrossingFieldName = "RoadCrossing";
        public static readonly string EnclosureTypeFieldName = "EnclosureType";
        public static readonly string DuctClassTypeFieldName = "DuctClass";

        /// <summary>
        /// Throws ArgumentException if DuctClass is already present, so call it once per duct;
        /// CheckForDuctTypeOnDucts later overwrites the value by indexer.
        /// </summary>
        public static void AddExtraDuctFields(ref Dictionary<string, string> asset)
        {
            asset.Add(DuctClassTypeFieldName, "MicroDuct");
        }

        public static void AddExtraCabinetFields(ref Dictionary<string, string> asset)
        {
            asset.Add(EnclosureTypeFieldName, "PCA");
        }

        /// <summary>
        /// Defaults for a trench with no linked ducts; a duct pass in CheckForAssetGEOMLink
        /// replaces Length, MixedDucts, DuctType and ExtraMultiDuctCount where its counts call for
        /// it.
        /// </summary>
        public static void AddExtraTrenchFields(ref Dictionary<string, string> asset)
        {
            asset.Add(MixedDuctsTypeFieldName, "No");
            asset.Add(DuctTypeFieldName, "MicroDuct");
            asset.Add(SurfaceTypeFieldName, "Unknown");
            asset.Add(LengthFieldName, "Short");
            asset.Add(DepthFieldName, "");
            asset.Add(VoltageFieldName, "");
            asset.Add(AssetIdFieldName, "");
            asset.Add(ExtraMultiDuctCountFieldName, "0");
            asset.Add(ReinstatementTypeFieldName, "4");
            asset.Add(RoadCrossingFieldName, "No");
        }

        /// <summary>
        /// Only assets whose _CLASS contains "duct" in any case are touched; those without
        /// assettype, or with another value, keep their DuctClass as it was.
        /// </summary>
        public static void CheckForDuctTypeOnDucts(ref List<Dictionary<string, string>> allAssets)
        {
            foreach (var asset in allAssets)
            {
                if (!asset["_CLASS"].ToLower().Contains("duct")) continue;

                var assetType = "";
                if (asset.TryGetValue(AssetTypeFieldName, out assetType))
                {
                    if (assetType.ToUpper() == "DUCTS-4") asset[DuctClassTypeFieldName] = "Multi-Duct";
                }

            }
        }

        /// <summary>
        /// Only trenches are updated; a trench without _GEOM is skipped entirely, while one with no
        /// matches still gets its Length recomputed when applyDuctProcess is set. The linked field
        /// is added with Add, so running this twice with one field name throws for any trench that
        /// found links.
        /// </summary>
        public static void CheckForAssetGEOMLink(ref List<Dictionary<string, string>> allAssets, IEnumerable<Dictionary<string, string>> assetsToCheckForLink, string linkedFieldName, bool applyDuctProcess = false)
        {
            foreach (var asset in allAssets)
            {
                if (!asset["_CLASS"].ToLower().Contains("trench")) continue;

                var assets = CheckForLinkedAssets(asset, assetsToCheckForLink);
                if (assets == null) continue;

                var foids = GetLinkedFoids(assets);

                if (!string.IsNullOrWhiteSpace(foids)) asset.Add(linkedFieldName, foids);

                // Counts linked assets by assettype. For three links typed DUCTS-4, ducts-4 and
                // anything else, multiDuctCount is 2 and otherDuctCount 1, giving MixedDucts
                // "Yes", DuctType "Multi-Duct" and ExtraMultiDuctCount "1".
                if (applyDuctProcess)
                {
                    int multiDuctCount = 0;
                    int otherDuctCount = 0;
                    bool multiDuct = false;
                    foreach (var ductAsset in assets)
                    {
                        var attrType = "";
                        if (ductAsset.TryGetValue(AssetTypeFieldName, out attrType) && attrType.ToUpper() == "DUCTS-4")
                        {
                            multiDuctCount++;
                            multiDuct = true;
                        }
                        else otherDuctCount++;
                    }

                    asset[LengthFieldName] = GetTrenchLength(asset);

                    if (multiDuctCount > 0 && otherDuctCount > 0) asset[MixedDuctsTypeFieldName] = "Yes";
                    if (multiDuct) asset[DuctTypeFieldName] = "Multi-Duct";
                    if (multiDuctCount > 1) asset[ExtraMultiDuctCountFieldName] = (multiDuctCount - 1).ToString();
                }
            }
        }

        /// <summary>
        /// A trench without _GEOM is treated as "Short".
        /// </summary>
        public static string GetTrenchLength(Dictionary<string, string> asset)
        {
            var geomLine = "";
            if (asset.TryGetValue("_GEOM", out geomLine))
            {
                var lines = GenerateLinesFromGEOM(geomLine).ToList();
                // Every segment is measured. A geometry with one point yields no segments, so its
                // length is 0.
                var dist = lines.Sum(line => GetDistance(line.FirstPoint, line.LastPoint));
                // Length in coordinate units. Exactly 500 is still "Short".
                if (dist > 500)
                {
                    return "Long";
                }
                else return "Short";
            }
            else return "Short";
        }

        /// <summary>
        /// Joins each asset's _FOID with commas, so links "A" and "B" give "A,B"; no assets give
        /// "", which CheckForAssetGEOMLink treats as nothing to add.
        /// </summary>
        public static string GetLinkedFoids(IEnumerable<Dictionary<string, string>> linkedAssets)
        {
            string linkedFoids = "";

            foreach (var asset in linkedAssets)
            {
                linkedFoids += $"{asset["_FOID"]},";
            }

            //remove trailing ","
            linkedFoids = linkedFoids.TrimEnd(',');

            return linkedFoids;
        }

        /// <summary>
        /// A candidate links when each trench vertex lies within 0.01 of some candidate vertex;
        /// direction, order and extra candidate vertices do not matter. A one-point trench has no
        /// segments and so no vertices, which leaves the test true and links every candidate. A
        /// point candidate likewise has no vertices, so it links only in that case. Returns null
        /// only when the trench lacks _GEOM.
        /// </summary>
        public static IEnumerable<Dictionary<string, string>> CheckForLinkedAssets(Dictionary<string, string> asset, IEnumerable<Dictionary<string, string>> assetsToCheckForLink)
        {
            var geom = "";
            List<Dictionary<string, string>> linkedAssets = new List<Dictionary<string, string>>();
            if (asset.TryGetValue("_GEOM", out geom))
            {
                //get single "line" from trench asset geom -- trench can only be a Line
                var trenchPoints = new List<Point>();
                var trenchLines = GenerateLinesFromGEOM(geom);
                //get the punch points of the trench line
                foreach (var line in trenchLines)
                {
                    trenchPoints.Add(line.FirstPoint);
                    trenchPoints.Add(line.LastPoint);
                }

                foreach (var assetToCheck in assetsToCheckForLink)
                {
                    var assetToCheckPoints = new List<Point>();
                    // This writes into the caller's dictionary, so a candidate without geometry
                    // leaves with "POINT(0 0)" set.
                    if (!assetToCheck.ContainsKey("_GEOM")) assetToCheck["_GEOM"] = "POINT(0 0)";

                    foreach (var line in GenerateLinesFromGEOM(assetToCheck["_GEOM"]))
                    {
                        assetToCheckPoints.Add(line.FirstPoint);
                        assetToCheckPoints.Add(line.LastPoint);
                    }

                    // Inner trench vertices appear twice in trenchPoints, as the end of one
                    // segment and the start of the next, which only repeats a check.
                    bool allTrenchPointsFound = true;
                    foreach (var trenchNode in trenchPoints)
                    {
                        var trenchPointFound = assetToCheckPoints.Any(ductNode =>
                        {
                            var dist = GetDistance(ductNode, trenchNode);
                            // Strictly under 0.01 coordinate units counts as the same node;
                            // exactly 0.01 does not.
                            if (dist < 0.01) return true;
                            else return false;
                        });

                        if(!trenchPointFound)
                        {
                            allTrenchPointsFound = false;
                        }
                    }

                    if (allTrenchPointsFound)
                    {
                        linkedAssets.Add(assetToCheck);
                    }
                }


                return linkedAssets;
            }
            else return null; //no Geom ?
        }


        /// <summary>
        /// Decimal differences are squared as doubles, so (0,0) to (3,4) gives 5, in whatever units
        /// the coordinates use.
        /// </summary>
        private static double GetDistance(Point point1, Point point2)
        {
            return Math.Sqrt(
                            Math.Pow((double)(point2.X - point1.X), 2) +
                            Math.Pow((double)(point2.Y - point1.Y), 2) * 1.0);
        }

        /// <summary>
        /// Turns consecutive points into segments: "LINESTRING(0 0,3 4,3 10)" gives (0 0 to 3 4)
        /// and (3 4 to 3 10). A single point gives no segments. A point part with fewer than two
        /// numbers throws IndexOutOfRangeException, and any text beyond the second number is
        /// ignored.
        /// </summary>
        private static IEnumerable<Line> GenerateLinesFromGEOM(string geom)
        {
            var geomSubstring = getCoords(geom);
            var geometriesToCheck = new List<Line>();

            var points = new List<Point>();
            // Each point must be "x y" with a single space, with a dot as the decimal separator.
            var individualPoints = geomSubstring.Split(',');
            foreach (var point in individualPoints)
            {
                var coords = point.Trim().Split(' ');
                points.Add(new Point(decimal.Parse(coords[0].Trim(), CultureInfo.InvariantCulture), decimal.Parse(coords[1].Trim(), CultureInfo.InvariantCulture)));
            }

            // The two-point branch yields the same single segment the loop below would.
            if (points.Count == 2)
            {
                var line = GenerateTrenchLine(points, 0, 1);
                geometriesToCheck.Add(line);
            }
            else if (points.Count > 2)
            {
                for (int i = 0; i < points.Count - 1; i++)
                {
                    var line = GenerateTrenchLine(points, i, i + 1);
                    geometriesToCheck.Add(line);
                }
            }

            return geometriesToCheck;
        }

        private static Line GenerateTrenchLine(IList<Point> points, int firstPointIndex, int lastPointIndex)
        {
            var firstPoint = points[firstPointIndex];
            var lastPoint = points[lastPointIndex];

            return new Line(firstPoint, lastPoint);
        }

        /// <summary>
        /// Takes the text after the first "(" and strips every trailing ")", so "POINT(1 2)" gives
        /// "1 2". Only that first bracket is removed, so "POLYGON((0 0,1 1))" keeps a leading "(".
        /// Text with no "(" is returned whole, because IndexOf gives -1 and Substring starts at 0.
        /// </summary>
        public static string getCoords(string geomLine)
        {
            return geomLine.Substring(geomLine.IndexOf('(') + 1).TrimEnd(')');
        }

        /// <summary>
        /// If A and C share X, the result is whether B shares it too, and likewise for Y. Otherwise
        /// the two coordinate-difference products must differ by less than 1: A(0,0), C(2,2),
        /// B(4,4) gives 4 and 4, so true.
        /// </summary>
        private static bool inLine(Point A, Point B, Point C)
        {
            if (A.X == C.X) return B.X == C.X;
            if (A.Y == C.Y) return B.Y == C.Y;

            var comp1 = (A.X - C.X) * (A.Y - C.Y);
            var comp2 = (C.X - B.X) * (C.Y - B.Y);

            if (Math.Abs(comp1 - comp2) < 1) return true;
            else return false;
        }

        /// <summary>
        /// Solves for the parameters r and s along each segment; parallel or collinear segments
        /// give denom 0 and return false. For (0,0)-(2,2) against (0,2)-(2,0), denom is -8 and both
        /// numerators -4, so r and s are 0.5 and the segments cross. Touching at an endpoint (r or
        /// s of 0 or 1) counts.
        /// </summary>
        private static bool FindLineIntersection(Point start1, Point end1, Point start2, Point end2)
        {
            var denom = ((end1.X - start1.X) * (end2.Y - start2.Y)) - ((end1.Y - start1.Y) * (end2.X - start2.X));

            if (denom == 0) return false;

            var numer = ((start1.Y - start2.Y) * (end2.X - start2.X)) - ((start1.X - start2.X) * (end2.Y - start2.Y));
            var r = numer / denom;

            var numer2 = ((start1.Y - start2.Y) * (end1.X - start1.X)) - ((start1.X - start2.X) * (end1.Y - start1.Y));
            var s = numer2 / denom;

            if ((r < 0 || r > 1) || (s < 0 || s > 1)) return false;

            return true;
        }

        /// <summary>
        /// Extension method; string.IndexOf(string) compares using the current culture. "a-b-c"
        /// with "-" and "+" gives "a+b-c", and an empty find matches at 0, so replace is prepended.
        /// </summary>
        public static string ReplaceFirstOccurrence(this string source, string find, string replace)
        {
            int ix = source.IndexOf(find);
            if (ix == -1) // does not exists
            {
                return source;
            }
            return source.Remove(ix, find.Length).Insert(ix, replace);
        }

        /// <summary>
        /// Matching ignores case. On a match featClass is rewritten through ref to its parent name
        /// and the pair holds a field name and the original spelling, so "Multi_Ducts" becomes
        /// "ducts" with ("DuctType", "Multi_Ducts"). Other names return null and leave featClass
        /// unchanged.
        /// </summary>
        public static KeyValuePair<string, string>? FormatFeatClass(ref string featClass)
        {
            var oldFeatClass = featClass;

            //for MDF feature names where they have _ between parent folder and sub folder
            switch (featClass.ToLower())
            {
                case "access_cabinets":
                case "drop_cabinets":
                case "passive_cabinets":
                    featClass = "cabinets";
                    return new KeyValuePair<string, string>("CabinetType", oldFeatClass);

                case "duct_assemblies":
                case "multi_ducts":
                    featClass = "ducts";
                    return new KeyValuePair<string, string>("DuctType", oldFeatClass);
            }

            return null;
        }
        /// <summary>
        /// The prefix test runs after the file name is prepended, so value "123" from "Area1.gcd"
        /// verified gives "VD-Area1-123", while a file named "VDsurvey.gcd" gives "VDsurvey-123"
        /// with no extra prefix.
        /// </summary>
        public static string CreateFOID(string value, string featClass, string gcdFilePath, bool verifiedGCD)
        {
            var FOID = value;

            FOID = Path.GetFileNameWithoutExtension(gcdFilePath) + "-" + FOID;

            if (verifiedGCD)
            {
                if (!FOID.StartsWith("VD")) FOID = "VD-" + FOID;
            }
            else if (!FOID.StartsWith("CD")) FOID = "CD-" + FOID;

            return FOID;
        }

    }
}
