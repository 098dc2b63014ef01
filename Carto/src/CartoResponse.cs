/*
 * Data-only classes mirroring a query response: result rows, elapsed time, a field type entry and
 * a total row count.
 */
using System.Collections.Generic;

public class CartoResponse
{
    /// <summary>
    /// Left null until assigned; nothing here creates the list.
    /// </summary>
    public List<Row> Rows { get; set; }
    public float time { get; set; }
    public Fields fields { get; set; }
    public int total_rows { get; set; }
}
public class Fields
{
    public Cartodb_Id Cartodb_Id { get; set; }
}
public class Cartodb_Id
{
    public string type { get; set; }
}
public class Row
{
	public int cartodb_id { get; set; }
    public string foid { get; set; }
    public string featclass { get; set; }
    public string table { get; set; }
    public string json { get; set; }
    public string XYgeom { get; set; }
}
