using System;
using System.Linq;

namespace obraNex {
    /// <summary>
    /// The message to be uploaded
    /// </summary>
    [Serializable]
    class clsTrackingMessage {
        public clsLocation c;
        public string guidUser;
        public string msgID;

        /// <summary>
        /// Constructor using a Location object
        /// </summary>
        /// <param name="c"></param>
        /// <param name="guidUser"></param>
        public clsTrackingMessage(clsLocation c, string guidUser) {
            msgID = DateTime.Now.Ticks.ToString();
            this.c = c;
            this.guidUser = guidUser;
        }

        /// <summary>
        /// Constructor using a string, from other source
        /// </summary>
        /// <param name="s"></param>
        public clsTrackingMessage(string s) {
            try {
                string[] sa = s.Split('|');
                if (sa.Length == 5) {
                    guidUser = sa[0];
                    msgID = sa[1];
                    c = new clsLocation(Convert.ToDouble(sa[2]), Convert.ToDouble(sa[3]), (Convert.ToDateTime(sa[4])));
                }
            } catch { }
        }

        public string getMsgID(){
            return msgID;
        }


        /// <summary>
        /// Return as one string field to upload
        /// </summary>
        /// <returns></returns>
        public string AsHTTPget() {
            return c.AsHttpGet() + "&user=" + guidUser + "&MSGID=" + msgID;
        }
        public string AsHTTPgetheader() {
            return "user=" + guidUser + "&MSGID=" + msgID;
        }
        /// <summary>
        /// Return as one string field for saving on the phone
        /// </summary>
        /// <returns></returns>
        public string AsString() {
            return guidUser + "|" + msgID  +  "|" + c.AsString();
        }
    }
}
