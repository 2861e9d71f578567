using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.ComponentModel;
using System.Media;

namespace obraNex {
    public class Tracker {
        private string _sServer;
        private List<clsTrackingMessage> _trackQueue;

        public event EventHandler QueueChanged;

        /// <summary>
        /// constructor for tracker
        /// </summary>
        public Tracker() {
            _trackQueue = new List<clsTrackingMessage>();
            _sServer = "http://203.0.113.10/";
        }

        ~Tracker() {

        }


        public void SetServer(string sServer) {
            _sServer = sServer;

        }

        /// <summary>
        /// Finds message in Queue by id and removes it. Returns true if any found and removed.
        /// </summary>
        /// <param name="sMsgID"></param>
        /// <returns></returns>
        private bool RemoveMessageFromQueue(string sMsgID) {
            int iCount = 0;
            int i = 0;

            while (i < _trackQueue.Count) {
                // did we find the message to ack in our queue
                if (_trackQueue[i].msgID == sMsgID) {
                    _trackQueue.RemoveAt(i);
                    iCount = iCount + 1;
                } else {
                    i = i + 1;
                }
            }

            if (iCount == 0) {
                return false;
            } else {
                return true;
            }
        }


        private string ExtractJSON(ref string sJSON, string sfield, bool bCut) {
            string sVal = "";

            // field name could be at start
            int iStart = sJSON.ToLower().IndexOf("\"" + sfield.ToLower() + "\"");
            if (iStart == -1) {
                return sVal;
            }

            // move to the value
            iStart = iStart + sfield.Length + 3;

            // find where the value ends, either with a comma or a bracket.
            int iCut = sJSON.IndexOf(",", iStart);
            if (iCut == -1) {
                iCut = sJSON.IndexOf("}", iStart);
            }

            if (iCut == -1) {
                return sVal;
            }

            sVal = sJSON.Substring(iStart, iCut - iStart);

            if (bCut) {
                sJSON = sJSON.Substring(iCut);
            }

            // remove quote and {
            sVal = sVal.Replace("\"", "");
            sVal = sVal.Replace("}", "");

            return sVal;
        }

        private void PlaySound(int iWavinx) {
            string sfile  = "";

            try {
                System.Media.SoundPlayer player = new SoundPlayer(sfile);
                player.Play();
            }
            catch {
                //do nothing, it's just a sound
            }
        }


        /// <summary>
        /// Invoke the Changed event; called whenever the queue changes.
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnQueueChanged(EventArgs e) {
            if (QueueChanged != null) {
                QueueChanged(this, e);
            }
        }


        private void bs_PositionSendCompleted(object sender, AsyncCompletedEventArgs e) {
            bool playsound = false;
            string sMsgID = "";

            DownloadStringCompletedEventArgs myResult = (DownloadStringCompletedEventArgs)e;
            string sResult = myResult.Result;

            // result is JSON
            string sStatus = ExtractJSON(ref sResult, "status", false);


            if (sStatus == "OK") {
                sMsgID = ExtractJSON(ref sResult, "MSGID", false);
                playsound = true;
                PlaySound(4);
            }
            else {
                sMsgID = sResult;
            }

            // Sent the Event!!
            QueueChangedEventArgs args = new QueueChangedEventArgs();
            args.sStatus = "ACK:" + sMsgID; 
            OnQueueChanged(args);


            if (!playsound) {
                PlaySound(0);
            }


        }


        public void PostURL(string sPartialURL) {
            WebClient bs = new WebClient();
            bs.DownloadStringCompleted += new AsyncCompletedEventHandler(bs_PositionSendCompleted);

            string sFullURL = _sServer + sPartialURL ;
            // get the data in Ascynch mode, if we get a response the bs_PositionSendCompleted is called
            bs.DownloadStringAsync(new Uri(sFullURL), null);


        }



        private void bs_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e) {
            // Sent the Event!!
            QueueChangedEventArgs args = new QueueChangedEventArgs();
            args.sStatus = "DOWNLOADACK";
            OnQueueChanged(args);
        }


        public void GetURLResponce(string sPartialURL, string sFILE) {
            WebClient bs = new WebClient();
            bs.DownloadFileCompleted += new AsyncCompletedEventHandler(bs_DownloadFileCompleted);

            string sFullURL = _sServer + sPartialURL;
            // get the data in Ascynch mode, when the download finishes bs_DownloadFileCompleted is called
            bs.DownloadFileAsync(new Uri(sFullURL), sFILE,null);
        }





    }


}
