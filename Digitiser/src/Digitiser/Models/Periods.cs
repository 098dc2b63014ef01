using System.Collections.Generic;
using System.Linq;

namespace Digitiser.Models
{
    /// <summary>The company's inspection frequencies, read from its K-Periods.txt (JSON).</summary>
    public class Periods
    {
        public List<PeriodDetails> Frequencies { get; set; } = new List<PeriodDetails>();

        /// <summary>The frequency of that name, or null.</summary>
        public static PeriodDetails FindPeriod(Periods periods, string name)
        {
            return periods.Frequencies.FirstOrDefault(x => x.Name == name);
        }
    }

    public class PeriodDetails
    {
        public string Name { get; set; }
        public string Period { get; set; }
    }
}
