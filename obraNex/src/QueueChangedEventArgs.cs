/*
 * Event data carrying one free-form status text for queue-change notifications.
 */
using System;

namespace obraNex {
    public class QueueChangedEventArgs : EventArgs {
        public string sStatus { get; set; }

        public QueueChangedEventArgs() : base() {
            
        }
    }
}
