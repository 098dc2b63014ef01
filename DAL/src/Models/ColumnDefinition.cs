namespace DAL.Models
{
    /// <summary>
    /// One column of a table: its name and the .NET type name the provider reports for it
    /// (for example "System.String").
    /// </summary>
    public class ColumnDefinition
    {
        public string ColumnName { get; set; }
        public string DataType { get; set; }
    }
}
