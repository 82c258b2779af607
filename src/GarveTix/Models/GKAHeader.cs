using System;
using System.Collections.Generic;

namespace GarveTix.Models
{
    public class GKAHeader
    {
        public GKAHeader()
        {
            Readings = new List<GKAReading>();
        }

        public int StationId { get; set; }
        public string StationName { get; set; }

        /// GPS Weeks -- probably not needed, but apparently has to be maintained
        public double GPSWeeks { get; set; }

        /// GPS Days -- probably not needed, but apparently has to be maintained
        public double GPSDays { get; set; }

        public double GPSSeconds { get; set; }

        /// probably not needed, but apparently has to be maintained
        public decimal Unknown5 { get; set; }

        /// Which side of the instument the prism was on
        /// 0 = right side up
        /// 1= upside down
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

    public class GKAReading
    {
        public int StationId { get; set; }
        public string StationName { get; set; }

        /// GPS Weeks -- probably not needed, but apparently has to be maintained
        public double GPSWeeks { get; set; }

        /// GPS Days -- probably not needed, but apparently has to be maintained
        public double GPSDays { get; set; }
        public double GPSSeconds { get; set; }

        /// probably not needed, but apparently has to be maintained
        public decimal Unknown5 { get; set; }

        /// Which side of the instument the prism was on
        /// 0 = right side up
        /// 1= upside down
        public int Face { get; set; }
        public decimal SD { get; set; }
        public decimal DSD { get; set; }
        public decimal Unknown9 { get; set; }
        public decimal HA { get; set; }
        public decimal DHA { get; set; }
        public decimal VA { get; set; }
        public decimal DVA { get; set; }
        public decimal Unknown14 { get; set; }
        public decimal Unknown15 { get; set; }
        public decimal Unknown16 { get; set; }
        public decimal Unknown17 { get; set; }
        public decimal Unknown18 { get; set; }
        public decimal X { get; set; }
        public decimal Y { get; set; }
        public decimal Z { get; set; }
        public decimal DE { get; set; }
        public decimal DN { get; set; }
        public decimal Unknown24 { get; set; }
        public decimal Unknown25 { get; set; }
        public decimal Unknown26 { get; set; }
        public string Unknown27 { get; set; }
        public decimal Unknown28 { get; set; }

        /// Reading time
        public string Unknown29 { get; set; }

        /// Reading time
        public string Unknown30 { get; set; }
        public decimal Unknown31 { get; set; }

        public DateTime EdittedDate
        {
            get
            {
                DateTime dtBaseDate = new DateTime(1980, 1, 6);

                dtBaseDate = dtBaseDate.AddDays(this.GPSWeeks * 7);
                return dtBaseDate.AddSeconds(this.GPSSeconds);
            }
        }
    }
}
