/*
 * Holds a request string in CallJson and, when ProcessCall runs, splits it into company, foid, key
 * and value, which are exposed through read-only properties.
 */
using System;
using System.Collections.Generic;
using Reflection.Models;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using System.Web;

using Postgres;
using Carto;

namespace Digitiser.Models
{
    public class AssetAddToJson
    {
        public string CallJson { get; set; }

        private string company = "";
        private string foid = "";
        private string key = "";
        private string value = "";
        private Dictionary<string, Object> assetData = new Dictionary<string, Object>();
        private string logFile = DateTime.Now.ToString("ddMMyyyyHHmmssfff");

        public string Company { get { return company; } }
        public string Foid { get { return foid; } }
        public string Key { get { return key; } }
        public string Value { get { return value; } }

        private bool ParseCall()
        {
            // CallJson is read as a URL query string such as company=a&foid=1&key=k&value=v, so it
            // must be set before ProcessCall; values are URL-decoded, and an absent key leaves its
            // field null.
            var keyValueCall = HttpUtility.ParseQueryString(CallJson);
            company = keyValueCall["company"];
            foid = keyValueCall["foid"];
            key = keyValueCall["key"];
            value = keyValueCall["value"];

            return true;
        }

        /// <summary>
        /// Returns true whether or not any of the four keys were found.
        /// </summary>
        public bool ProcessCall()
        {
            //  1. Parse call
            ParseCall();

            return true;
        }
    }
}
