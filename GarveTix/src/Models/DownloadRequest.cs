namespace GarveTix.Models
{
	public class DownloadRequest
	{
		public DownloadRequest()
		{
			DownloadAttempts = 0;
		}

		/// <summary>
		/// the company used to identify the destination folder
		/// </summary>
		public string Company { get; set; }

		/// <summary>
		/// the log file that will be downloaded...
		/// </summary>
		public string Source { get; set; }

		/// <summary>
		/// the location on this machine to download the log file to...
		/// </summary>
		public string Destination { get; set; }

		/// <summary>
		/// The number of times we have attempted to download the file,
		/// it will only be attempted a set amount of times...
		/// </summary>
		public int DownloadAttempts { get; set; }

		/// <summary>
		/// The last time we tried to download the file...
		/// </summary>
		public string LastExecution { get; set; }

		/// <summary>
		/// the last error we hit when trying to download the file as a string...
		/// </summary>
		public string LastError { get; set; }
	}
}
