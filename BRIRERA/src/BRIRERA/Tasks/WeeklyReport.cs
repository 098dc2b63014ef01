/*
 * Rebuilds the FullDump.JFL file from the database on Fridays and converts it into three XLSX
 * workbooks, one for each template name. The JFL is written to the K-Matic temp folder and then
 * read back from GetTempFolder, which points to the same folder on a PC.
 */
using Tasks.Base;
using System;
using System.IO;
using pelrito;
using pelritoExternalData;

namespace BRIRERA.Tasks
{
    public class WeeklyReport : TaskBase
    {
        public WeeklyReport(Trigger trigger, FileInfo logFile)
            : base("Creating FullDump.jfl.", "Creates the FullDUmp.jfl file.", trigger, logFile)
        {
            Log.Info("Create FullDump.jfl.");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger));
        }

        public override void Execute()
        {
            Log.Info("Executing the creation of FullDump.jfl");
            Log.Debug("Preparing to to create the FullDUmp.jfl.");

            string day = DateTime.Now.DayOfWeek.ToString();

            // DayOfWeek.ToString gives the enum name, so this check does not depend on culture. On
            // every other day, Execute only logs.
            if (day.ToLower() == "friday")
            {
                // This must run before the conversions, because each ExportFullDump call reads the
                // JFL file written here.
                ExportToFullDumpJFL();

                ExportFullDump("FullDump");
                ExportFullDump("HighExposure");
                ExportFullDump("MV Inventry");
            }

            Log.Info("Finished creating FullDump.jfl.");
        }

        void ExportToFullDumpJFL()
        {
            /////////////////////////////////
            //Export the data to a JFL file//
            /////////////////////////////////

            //Get the export file name and path
            string sExportFileName = pelritoUtils.GetMyKmaticFolder() + @"\temp\FullDump.JFL";

            //Get the data to be extracted
            DateTime dfrom = new DateTime(2016, 1, 1);
            // The range runs from a fixed start up to the current moment, so every run exports all
            // records since that start, not just the past week.
            DateTime dto = DateTime.Now;

            pelritoDBaccess db = new pelritoDBaccess("");

            db.RebuildJFLfromDB(sExportFileName, "",dfrom, dto, "", "", true);
        }

        void ExportFullDump(string sTemplateName)
        {
            ///////////////////////////////////
            //Convert the JFL file to XLSX   //
            ///////////////////////////////////

            //Get the export file name and path
            
            string sJFLFile = pelritoUtils.GetTempFolder() + @"\FullDump.JFL";
            

            // With no template name, the output sits next to the JFL as FullDump.XLSX.
            string sExportFile = Path.ChangeExtension(sJFLFile, ".XLSX");
            if (sTemplateName != "")
            {
                // A template name replaces the file name. For example, "MV Inventry" gives "MV
                // Inventry.XLSX" in the same temp folder. Reusing a name overwrites that workbook,
                // if the converter replaces existing files.
                sExportFile = Path.GetDirectoryName(sExportFile) + "\\" + sTemplateName + ".XLSX";
            }

            clsJFLtoIceXLSX jfl = new clsJFLtoIceXLSX();
            jfl.ConvertJFLtoXLS(sJFLFile, sExportFile, sTemplateName);
        }
    }
}
