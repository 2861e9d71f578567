/*
 * Defines the event data passed by this namespace's WebClient: progress counts for downloads and
 * uploads, and completion results that add the downloaded text or the upload's reply bytes to the
 * error, cancellation and user-token data of AsyncCompletedEventArgs.
 */
using System.Xml.Serialization;
using System.ComponentModel;
using System.Net;
using System;

namespace obraNex
{
    /// <summary>
    /// TotalBytesToReceive carries the response's ContentLength, which can be -1 when the server
    /// sends none.
    /// </summary>
    class DownloadProgressChangedEventArgs
    {
        internal DownloadProgressChangedEventArgs(long bytesReceived, long totalBytesToReceive)
        {
            BytesReceived = bytesReceived;
            TotalBytesToReceive = totalBytesToReceive;
        }

        internal long BytesReceived { get; private set; }
        internal long TotalBytesToReceive { get; private set; }
    }


    class DownloadStringCompletedEventArgs : AsyncCompletedEventArgs
    {
        internal DownloadStringCompletedEventArgs(Exception error, bool cancelled, Object userToken, string result) :
            base(error, cancelled, userToken)
        {
            Result = result;
        }

        /// <summary>
        /// Holds the text read so far even when Error or Cancelled is set.
        /// </summary>
        internal string Result { get; private set; }
    }

    class UploadProgressChangedEventArgs
    {
        internal UploadProgressChangedEventArgs(long bytesSent, long totalBytesToSend)
        {
            BytesSent = bytesSent;
            TotalBytesToSend = totalBytesToSend;
        }

        internal long BytesSent { get; private set; }
        internal long TotalBytesToSend { get; private set; }
    }

    class UploadStringCompletedEventArgs : AsyncCompletedEventArgs
    {
        internal UploadStringCompletedEventArgs(Exception error, bool cancelled, Object userToken, byte[] result) :
            base(error, cancelled, userToken)
        {
            Result = result;
        }

        internal byte[] Result { get; private set; }
    }
}
