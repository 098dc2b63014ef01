/*
 * Runs a scheduled SQL report. It acts when today is the scheduled weekday, the current short time
 * equals the scheduled time and nothing was sent today. It then queries Postgres, writes the rows
 * to an Excel workbook in the attachments folder, and drops a JSON email describing it into the
 * message queue folder. It returns true only when that email file is written, which the caller
 * uses to record LastSent; every other case returns false. A missing parameter key or a failing
 * query throws out to the caller.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using Newtonsoft.Json;
using ClosedXML.Excel;
using ReportGenerator.Models;
using ReportGenerator.Extensions;
using QueueLocations;
using Postgres;

namespace ReportGenerator.Commands
{
    public class EmailReport
    {
        #region "Execute"
        /// <summary>
        /// Reads the keys LastSent, ScheduledDay, ScheduledTime, SQL, FileName, Recipients, Subject
        /// and Body; an absent key throws KeyNotFoundException.
        /// </summary>
        public static bool Execute(Dictionary<string, string> parameters)
        {
            bool result = false;
            try
            {
                // LastSent holds the short date of the last send, so a report goes out at most
                // once per day; an empty value means it was never sent.
                if ((parameters["LastSent"] == "") || (parameters["LastSent"] != DateTime.Now.Date.ToShortDateString()))
                {
                    // ScheduledDay must match the enum day name exactly, such as "Monday".
                    if (DateTime.Now.DayOfWeek.ToString() == parameters["ScheduledDay"])
                    {
                        // The match is to the minute in the current culture's short time format,
                        // for example "14:30", so the report is built only if the queue runs
                        // during that exact minute.
                        if (DateTime.Now.ToShortTimeString() == parameters["ScheduledTime"])
                        {
                            PostgresHandler postgres = new PostgresHandler();
                            DataTable data = postgres.SQLExecute(parameters["SQL"]);
                            // With no rows nothing is saved or queued and false is returned, so
                            // LastSent stays unchanged and a later run in the same minute tries
                            // again.
                            if (data.Rows.Count > 0)
                            {
                                using (var workbook = new XLWorkbook())
                                {
                                    var worksheet = workbook.Worksheets.Add("Data");
                                    // The header loop leaves column equal to the column count,
                                    // which the next line uses to shade the whole header row.
                                    int column = 0;

                                    data.Columns.Cast<DataColumn>().ToList().ForEach(x => {
                                        column += 1;
                                        worksheet.Cell(1, column).Value = x.ToString();
                                    });

                                    worksheet.Range(worksheet.Cell(1, 1), worksheet.Cell(1, column)).Style.Fill.BackgroundColor = XLColor.LightGray;
                                    
                                    // Data starts on row 2, under the header; column is reset to 0
                                    // for each row.
                                    int row = 1;
                                    data.Rows.Cast<DataRow>().ToList().ForEach(x => {
                                        {
                                            row += 1;
                                            column = 0;
                                            x.ItemArray.ToList().ForEach(y => {
                                                column += 1;
                                                var cellText = y.ToString();
                                                // Values starting with "https" are shown as an
                                                // "Open" link instead of the raw address.
                                                if (cellText.StartsWith("https"))
                                                {
                                                    worksheet.Cell(row, column).Value = "Open";
                                                    worksheet.Cell(row, column).Hyperlink = new XLHyperlink(cellText);
                                                }
                                                else
                                                {
                                                    worksheet.Cell(row, column).Value = cellText;
                                                    worksheet.Cell(row, column).DataType = XLDataType.Text;
                                                }                                                
                                                worksheet.Column(column).AdjustToContents();
                                                // Text that parses as a date gets a DateTime type
                                                // and a fixed width of 16, overriding the width set
                                                // by AdjustToContents just above.
                                                if (DateTime.TryParse(cellText, out _))
                                                {
                                                    worksheet.Cell(row, column).DataType = XLDataType.DateTime;
                                                    worksheet.Column(column).Width = 16;
                                                }
                                            });
                                        }
                                    });
                                    // The saved path is AttachmentsFolder joined directly to
                                    // FileName, while the email carries only FileName.
                                    workbook.SaveAs(Locations.AttachmentsFolder + parameters["FileName"]);

                                    var email = new EmailMessage();
                                    email.Sender = "report.alert@reports.example";
                                    email.Recipients = parameters["Recipients"];
                                    email.Subject = parameters["Subject"];
                                    string templatefile = Path.Combine(AppContext.BaseDirectory, @"templates\SENDEMAIL-LoneWorkerAlert.html");
                                    // The lone worker template is no part of a report (its text is not
                                    // used): a missing template does not stop the report.
                                    string emailBody = File.Exists(templatefile) ? File.ReadAllText(templatefile) : "";
                                    email.Body = parameters["Body"];
                                    email.Attachments = parameters["FileName"];

                                    string queue = Locations.MessageQueue;
                                    // Six characters of a new GUID, together with the millisecond
                                    // timestamp, keep the names of files queued in the same
                                    // instant distinct.
                                    string emailguid = System.Guid.NewGuid().ToString().Substring(1, 6);
                                    string file = queue + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + emailguid + ".email";
                                    Directory.CreateDirectory(queue); // ensure that the sent folder exists

                                    // The queued .email file holds the serialized message as JSON.
                                    File.AppendAllText(file, JsonConvert.SerializeObject(email));

                                    result = true;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception error)
            {
                throw error;
            }
            return result;
        }
        #endregion
    }
}
