/*
 * Holds one field crew member's username, position and last-seen time, all set through the
 * constructor.
 */
using System;
using System.Xml.Serialization;

namespace obraNex {
    /// <summary>
    /// Class that holds the "Recently Seen" info
    /// </summary>
    public class clsFieldCrew {
        public string sUsername;
        public double dLat;
        public double dLng;
        public DateTime dtLastSeenTime;

        #region constructor
        /// <summary>
        /// Parameters dLat and dLng share the fields' names, so the this. prefix is needed to
        /// assign the fields.
        /// </summary>
        public clsFieldCrew(string sUser, double dLat, double dLng, DateTime dtLastSeen) {
            this.dLat = dLat;
            this.dLng = dLng;
            this.dtLastSeenTime = dtLastSeen;
            this.sUsername = sUser;


        }
        #endregion constructor

    }
}
