/*
 * Models one comma-separated queue command; assigning FileCommand fills eight fields in a fixed
 * order, and Action is read back lower-cased.
 */
using System;

namespace Digitiser.Models
{
    public class DCQFile
    {
        private string _action = "";
        /// <summary>
        /// Lower-casing happens on read, not on write, so the stored value keeps its case; "UPDATE"
        /// reads back as "update".
        /// </summary>
        public string Action { get { return _action.ToLower(); } set { _action = value; } }
        public string Schema { get; set; }
        public string Table { get; set; }
        public string Company { get; set; }
        public string Foid { get; set; }
        public string DataType { get; set; }
        public string ColumnName { get; set; }
        public string NewValue { get; set; }

        public string FileCommand
        {
            // Splits on every comma, so a value holding a comma shifts the fields, and a line with
            // fewer than eight parts throws IndexOutOfRangeException.
            set
            {
                //  0,tblasset,tblcable,company,248,string,category,maincore
                string[] splitter = value.Split(',');

                Action = splitter[0];
                Schema = splitter[1];
                Table = splitter[2];
                Company = splitter[3];
                Foid = splitter[4];
                DataType = splitter[5];
                ColumnName = splitter[6];
                NewValue = splitter[7];
            }
        }
    }
}
