namespace Carto.Models
{
    /// <summary>
    /// A CARTO Batch API job as the API reports it on creation and on each status read.
    /// </summary>
    public class CartoJobResponse
    {
        public string job_id { get; set; }
        public string status { get; set; }
    }
}
