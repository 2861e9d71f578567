using System;

namespace obraNex {
    /// <summary>
    /// Location object
    /// </summary>
    class clsLocation {
        public double dLat;
        public double dLng;
        public DateTime dtTimeStamp;

        public clsLocation(double dLat, double dLng, DateTime dtTimeStamp) {
            this.dLat = dLat; this.dLng = dLng; this.dtTimeStamp = dtTimeStamp;
        }

        /// <summary>
        /// Return as a string field with seperators to use as an uploadable message body
        /// </summary>
        /// <returns></returns>
        public string AsString() {
            return dLat.ToString("0.000000") + "|" + dLng.ToString("0.000000") + "|" + dtTimeStamp.ToString("u");
        }

        public string AsHttpGet() {
            return "x=" + dLat.ToString("0.000000") + "&y=" + dLng.ToString("0.000000") + "&dtGPSDateTime=" + dtTimeStamp.ToString("u");
        }

        public string AsJson() {
            return "{\"Lat\":" + dLat.ToString("0.000000") + ",\"Lng\":" + dLng.ToString("0.000000") + ",\"GPStime\":\"" + dtTimeStamp.ToString("u") + "\"}";
        }
    }
}
