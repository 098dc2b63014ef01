/*
 * Fetches records changed since a stored date from an integration web service, writes each record
 * to its own JSON file, and then advances the stored date. Execute reads the start date from
 * FileLastImported.txt in the export folder and POSTs a query built from the settings. It parses
 * the response's "jsonData" string as an array, flattens each item into a dictionary and saves it.
 * Failures are logged rather than thrown, and the elapsed time is logged either way.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Tasks.Base;

namespace GarveTix.Tasks
{
  public class ProcessNewData : TaskBase
  {
    private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
    private readonly string username = ConfigurationManager.AppSettings["Username"];
    private readonly string password = ConfigurationManager.AppSettings["Password"];
    private readonly string company = ConfigurationManager.AppSettings["Company"];
    private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];
    private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
    /// <summary>
    /// File names are appended directly to this value, so the setting must end with a path
    /// separator.
    /// </summary>
    private readonly string exportFolder = ConfigurationManager.AppSettings["JSONExportFolder"];

    public ProcessNewData(Trigger trigger, FileInfo logFile) : base("Process New Data", "Performs the processing of new data.", trigger, logFile)
    {
      Log.Info("Performs the processing of new data.");
      Log.Debug($"Parameter 'trigger' is '{trigger.ToString()}'");
    }

    /// <summary>
    /// Performs the processing of new data.
    /// </summary>
    public override void Execute()
    {
      Log.Info("Started the processing of new data.");

      Stopwatch watch = new Stopwatch();
      watch.Start();

      try {
        // The default value is 1 January 0001 at midnight, so a first run asks for everything
        // changed since then.
        DateTime maxDate = new DateTime();

        System.IO.Directory.CreateDirectory(exportFolder);

        if(File.Exists(exportFolder + "FileLastImported.txt"))
        {
          maxDate = DateTime.Parse(File.ReadAllText(exportFolder + "FileLastImported.txt"));
        }
        else
        {
          // The default date is stored so that later runs find the file and parse it.
          File.AppendAllText(exportFolder + "FileLastImported.txt", maxDate.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
        }

        // Only the password is escaped; for example, a password "a&b" becomes "a%26b", which keeps
        // it from splitting the query.
        string relURI = $"/api/getdata?username={username}&password={Uri.EscapeDataString(password)}&company={company}&featclass={featClass}&startdate={maxDate.ToString("dd/MMM/yyyy HH:mm:ss.fffffff")}";
        string absURI = integrationServer + relURI;

        // The log replaces the escaped password with "***", so the value must match the one
        // inserted in the URL.
        Log.Info("Attempting to connect to: " + absURI.Replace("password=" + Uri.EscapeDataString(password), "password=***"));

        WebRequest request = WebRequest.Create(absURI);
        request.Method = "POST";
        request.ContentLength = 0;

        using (StreamReader responseReader = new StreamReader(request.GetResponse().GetResponseStream(), Encoding.UTF8))
        {
          string responseContent = responseReader.ReadToEnd();
          // An empty body leaves the date file unchanged.
          if (responseContent != "")
          {
            JObject jsonObject = (JObject)JsonConvert.DeserializeObject(responseContent);
            // "jsonData" holds the array as JSON text inside a string, so it is parsed a second
            // time below.
            string data = jsonObject["jsonData"].ToString();
            if (data != "")
            {
              JArray itemObjects = (JArray)JsonConvert.DeserializeObject(data);
              foreach (JToken item in itemObjects)
              {
                Dictionary<string, object> dictionary = new Dictionary<string, object>();
                // {"Id":1,"json":{"Name":"x"}} becomes {"Id":1,"json":{...},"name":"x"}; later
                // keys overwrite earlier ones with the same name.
                foreach (JProperty prop in item.Children<JProperty>())
                {
                  if (dictionary.ContainsKey(prop.Name))
                    dictionary[prop.Name] = prop.Value;
                  else
                    dictionary.Add(prop.Name, prop.Value);

                  if (prop.Name == "json")
                    foreach (JProperty innerProp in prop.Value)
                    {
                      if (dictionary.ContainsKey(innerProp.Name.ToLower()))
                        dictionary[innerProp.Name.ToLower()] = innerProp.Value;
                      else
                        dictionary.Add(innerProp.Name.ToLower(), innerProp.Value);
                    }
                }
                // Substring(1, 6) takes the second to seventh characters of the GUID text.
                var guid = Guid.NewGuid().ToString().Substring(1, 6);
                System.IO.Directory.CreateDirectory(exportFolder);
                // Each file holds its own item's dictionary: the item's fields with the attributes
                // of its "json" beside them under lower-case names; the timestamp plus six GUID
                // characters keeps the names from colliding within one millisecond.
                File.AppendAllText(exportFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".json", JsonConvert.SerializeObject(dictionary));
              }

              var lastItem = itemObjects.LastOrDefault();
              // The last item's "modified" becomes the next run's start date, so this relies on
              // the service returning items in ascending change order; an empty array leaves the
              // old date in place.
              if (lastItem != null)
              {
                // If "modified" is missing or not a date, the exception skips the date update, but
                // the files already written stay in place.
                DateTime newMaxDate = (lastItem["modified"]).Value<DateTime>();
                File.WriteAllText(exportFolder + "FileLastImported.txt", newMaxDate.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
              }
            }
          }
        }
      }
      catch (Exception ex)
      {
        // The exception is not rethrown, so Execute returns normally after any failure.
        Log.Error("Error " + ex);
      }
      finally
      {
        // Runs on success and on error, so every run logs its duration.
        watch.Stop();
        Log.Info("Completed the process in " + watch.Elapsed);
      }
      Log.Info("Finished the processing of new data.");
    }
  }
}
