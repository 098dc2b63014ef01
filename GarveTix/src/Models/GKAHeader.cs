/*
 * Holds the same leading fields as a GKAReading record, from StationId to Unknown14, together with
 * a list of GKAReading entries.
 */
using System.Collections.Generic;

namespace GarveTix.Models
{
	public class GKAHeader
	{
		public GKAHeader()
		{
			// Readings starts as an empty list, so callers can add to it without a null check.
			Readings = new List<GKAReading>();
		}

		public int StationId { get; set; }
		public string StationName { get; set; }
		public double GPSWeeks { get; set; }
		public double GPSDays { get; set; }
		public double GPSSeconds { get; set; }
		public decimal Unknown5 { get; set; }
		public int Face { get; set; }
		public decimal SD { get; set; }
		public decimal DSD { get; set; }
		public decimal Unknown9 { get; set; }
		public decimal HA { get; set; }
		public decimal DHA { get; set; }
		public decimal VA { get; set; }
		public decimal DVA { get; set; }
		public decimal Unknown14 { get; set; }

		public List<GKAReading> Readings { get; set; }
	}
}
