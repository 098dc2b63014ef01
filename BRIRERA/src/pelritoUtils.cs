using System;
using System.IO;
using System.Linq;


using System.Reflection;
using System.Security.Cryptography;
using pelritoExternalData;


internal class pelritoUtils
{
    // Get application path for reading settings files
    public static string getAppPath()
    {
        // The first module's file name is taken and any leading or trailing backslashes are
        // trimmed, so callers always append a leading "\" themselves.
        return (Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetModules()[0].FullyQualifiedName).Trim('\\'));
    }



    // Get the temp folder for current user
    public static string GetTempFolder()
    {
        if (isPC())
        {
            // On a PC the temp folder sits under the K-matic folder; on Windows CE it is the
            // device root "\temp".
            return GetMyKmaticFolder() + @"\temp";
        }
        else
        {
            return @"\temp";
        }

    }

    // Extract the JSON fields from configuration files
    public static string ExtractJSONfield(string sField, string sJSON)
    {
        if (sField == "") { return ""; }
        // The field is wrapped as ",name:" so a match must start a key; with a leading comma added
        // to the JSON, the first key matches too.
        sField = "," + sField + ":";
        sJSON = "," + sJSON.Replace(Environment.NewLine, "").Trim('{');
        int firstQmk = -1;
        // An exact-case match is tried first; a case-insensitive search is the fallback.
        int ptr = sJSON.IndexOf(sField);
        if (ptr == -1)
        {
            ptr = sJSON.ToLower().IndexOf(sField.ToLower());
        }
        if (ptr != -1)
        {
            // ptr now points just past the colon, so the value is assumed to start with a quote
            // there; the closing quote is searched from the character after it.
            ptr = ptr + sField.Length;
            firstQmk = sJSON.IndexOf("\"", ptr + 1);
        }

        if ((ptr == -1) || (firstQmk == -1))
        {
            return "";
        }
        // The text between the opening and closing quotes, so "\"A\":\"xy\"" gives "xy"; values
        // containing quotes or spaces after the colon are not handled.
        return sJSON.Substring(ptr + 1, firstQmk - ptr - 1);
    }

    // Get the specific field from the JSON configuration file
    public static string GetSetting(string strSetting, string strSettingFile, int ln = -1)
    {
        // A missing settings file gives an empty string, the same as a missing field, so callers
        // cannot tell the two apart.
        if (!File.Exists(strSettingFile))
        {
            return "";

        }


        // Read entire text file content in one string    
        StreamReader sr = new StreamReader(strSettingFile);
        String strText = sr.ReadToEnd();
        sr.Close();


        return ExtractJSONfield(strSetting, strText);

    }

    // Retrieve specific configuration settings (passed in as a parameter argument)
    public static string GetConfigSetting(string sSetting)
    {
        string strSettingFile = GetMyKmaticFolder() + "\\K-Config.txt";
        return GetSetting(sSetting, strSettingFile);
    }

    // Read a complete file and store to a string
    public static string ReadCompleteFile(string sFile)
    {
        string retStr = "";
        if (!File.Exists(sFile))
        {
            return retStr;
        }

        StreamReader sr = new StreamReader(sFile);
        retStr = sr.ReadToEnd();
        sr.Close();
        return retStr;
    }

    public static bool isPC()
    {
        if (Environment.OSVersion.Platform == PlatformID.WinCE)
            return false;
        return true;

    }

    public static string GetMyDocsFolder()
    {
        string myDocPath = "";
        
        try
        {
            myDocPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);       
        }
        catch
        {
            myDocPath = "";
        }

        return myDocPath;
    }
    
    public static string GetMyKmaticFolder()
    {
        if (isPC())
        {
            string sRedirectFile = getAppPath() + @"\Redirect.txt";
            
            if (File.Exists(sRedirectFile))
            {
                
                String sRedirectLocation = ReadCompleteFile(sRedirectFile);


                // Only line breaks are stripped; other whitespace in the redirect file stays part
                // of the path.
                sRedirectLocation = sRedirectLocation.Replace(Environment.NewLine, "");

                // A redirect to a folder that does not exist falls through to the My Documents
                // default.
                if (Directory.Exists(sRedirectLocation))
                {
                    return sRedirectLocation;
                }

            }
        }
        else
        {
            // On Windows CE the marker file at the root switches data to the storage card.
            if (File.Exists(@"\RunFromSD.mrk"))
            {
                return @"\Storage Card\My Documents\K-Matic";
            }


        }
        //Default path to my documents
        return GetMyDocsFolder() + @"\K-matic";
    }
    
    //Get a field from a delimited line
    public static string getCSVField(int iField, string strline, string delim = ",")
    {
        int curPtr = -1;
        // Fields are zero-based: field 0 is the text before the first delimiter. With "a,b,c",
        // field 1 gives "b" and field 3 gives "".
        for (int idx = 1; idx <= iField; idx++)
        {
            curPtr = strline.IndexOf(delim, curPtr + 1);
            if (curPtr == -1)
            {
                return "";
            }

        }

        int nextptr = strline.IndexOf(delim, curPtr + 1);
        if (nextptr == -1) { nextptr = strline.Length; }
        return strline.Substring(curPtr + 1, nextptr - curPtr - 1);

    }

    //Get the path to Local data folder
    public static string GetMyKmaticDesktopDataFolder()
    {

        //Enure one folder index used for local data A via JSON settings   "DESKTOPDATAFOLDER":
        var path = GetConfigSetting("DESKTOPDATAFOLDER");

        // A non-empty DESKTOPDATAFOLDER setting overrides the default under the K-matic folder.
        if (path!="") {  return path;     }


        return GetMyKmaticFolder() + @"\DesktopData";
    }


}
