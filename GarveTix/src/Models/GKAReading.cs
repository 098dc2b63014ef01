using System;

namespace GarveTix.Models
{
	public class GKAReading
	{
		/// <summary>
		/// The station number as a string of size 3?
		/// </summary>
		public int StationId { get; set; }
		/// <summary>
		/// The station name as a string of size 13? can include leading spaces
		/// </summary>
		public string StationName { get; set; }
		/// <summary>
		/// (A 'number' of weeks)
		/// </summary>
		public double GPSWeeks { get; set; }
		/// <summary>
		/// (A 'number' of days)
		/// </summary>
		public double GPSDays { get; set; }
		/// <summary>
		/// (A 'number' of seconds)
		/// </summary>
		public double GPSSeconds { get; set; }
		/// <summary>
		/// 2164e-4
		/// </summary>
		public decimal Unknown5 { get; set; }
		/// <summary>
		/// 2 for face 2, 1 for face 1?
		/// </summary>
		public int Face { get; set; }
		/// <summary>
		/// Slope distance
		/// </summary>
		public decimal SD { get; set; }
		/// <summary>
		/// Delta SD
		/// </summary>
		public decimal DSD { get; set; }
		/// <summary>
		/// 3.7955E-05 - Manual or Target?
		/// </summary>
		public decimal Unknown9 { get; set; }
		/// <summary>
		/// Horizontal Angle
		/// </summary>
		public decimal HA { get; set; }
		/// <summary>
		/// Delta HA
		/// </summary>
		public decimal DHA { get; set; }
		/// <summary>
		/// Vertical Angle
		/// </summary>
		public decimal VA { get; set; }
		/// <summary>
		/// Delta VA
		/// </summary>
		public decimal DVA { get; set; }
		/// <summary>
		/// 3.7955E-05
		/// </summary>
		public decimal Unknown14 { get; set; }
		/// <summary>
		/// 3.7955E-05
		/// </summary>
		public decimal Unknown15 { get; set; }
		/// <summary>
		/// 3.7955E-05
		/// </summary>
		public decimal Unknown16 { get; set; }
		/// <summary>
		/// 3.7955E-05
		/// </summary>
		public decimal Unknown17 { get; set; }
		/// <summary>
		/// 3.7955E-05
		/// </summary>
		public decimal Unknown18 { get; set; }
		/// <summary>
		/// Easting
		/// </summary>
		public decimal X { get; set; }
		/// <summary>
		/// Northing
		/// </summary>
		public decimal Y { get; set; }
		/// <summary>
		/// Height
		/// </summary>
		public decimal Z { get; set; }
		/// <summary>
		/// StdDev of the X
		/// </summary>
		public decimal DE { get; set; }
		/// <summary>
		/// StdDev of the Y
		/// </summary>
		public decimal DN { get; set; }
		/// <summary>
		/// DH = StdDev of the Z
		/// </summary>
		public decimal Unknown24 { get; set; }
		/// <summary>
		/// 1e-06
		/// </summary>
		public decimal Unknown25 { get; set; }
		/// <summary>
		/// 9.0
		/// </summary>
		public decimal Unknown26 { get; set; }
		/// <summary>
		/// 12/5/2015 10:25:01 
		/// </summary>
		public string Unknown27 { get; set; }
		/// <summary>
		/// 8.5
		/// </summary>
		public decimal Unknown28 { get; set; }
		/// <summary>
		/// 0529 
		/// </summary>
		public string Unknown29 { get; set; }
		/// <summary>
		/// 12/5/2015 10:25:25 
		/// </summary>
		public string Unknown30 { get; set; }
		/// <summary>
		/// 0.11
		/// </summary>
		public decimal Unknown31 { get; set; }

		/// <summary>
		/// This gets worked out from the GPSWeeks and GPSSeconds.
		/// </summary>
		/// <value>The editted date.</value>
		public DateTime EdittedDate
		{
			get
			{
				var dt = new DateTime(1980, 1, 6);
				dt = dt.AddDays(GPSWeeks * 7);
				return dt.AddSeconds(GPSSeconds);
			}
		}
	}
}
