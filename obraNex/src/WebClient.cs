/*
 * Performs HTTP downloads and uploads of files, strings and XML-serialized objects, either on the
 * calling thread or on a new background thread. Each entry method calls TidyUp, copies its
 * arguments into instance fields, then runs the matching Worker method. The worker reads those
 * fields, streams data in 4096-unit chunks, checks _canceled between chunks and stores any
 * exception in _error instead of throwing. Because one operation's state lives in these shared
 * fields, an instance carries one operation at a time, and starting another resets the first.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;



namespace obraNex {
	class WebClient {
		public delegate void DownloadProgressChangedEventHandler(object sender, DownloadProgressChangedEventArgs e);
		public delegate void UploadProgressChangedEventHandler(object sender, UploadProgressChangedEventArgs e);

		/// <summary>
		/// Raised by WorkerDownloadFile after success, failure or cancellation, in the synchronous
		/// DownloadFile path as well as the asynchronous one.
		/// </summary>
		public event AsyncCompletedEventHandler DownloadFileCompleted;
		public event AsyncCompletedEventHandler DownloadStringCompleted;
		/// <summary>
		/// Raised once per chunk on whichever thread runs the worker, so handlers of an
		/// asynchronous download run on the background thread.
		/// </summary>
		public event DownloadProgressChangedEventHandler DownloadProgressChanged;
		public event AsyncCompletedEventHandler UploadFileCompleted;
		public event AsyncCompletedEventHandler UploadStringCompleted;
		public event UploadProgressChangedEventHandler UploadProgressChanged;

		/// <summary>
		/// Non-null only for an asynchronous operation; workers check it to decide whether to reset
		/// state themselves, and CancelAsync polls it to see the worker finish.
		/// </summary>
		private System.Threading.Thread _worker = null;
		private bool _canceled = false;
		private Uri _url = null;
		private String _method = null;
		private String _filePath = null;
		private StringBuilder _stringBuilder = null;
		private Object _userToken = null;
		/// <summary>
		/// Holds the exception a worker caught; synchronous callers rethrow it, and asynchronous
		/// callers receive it in the completion event args.
		/// </summary>
		private Exception _error = null;
		private Object _sendObject = null;
		private String _sendString = null;
		private byte[] _response = null;

		/* Downloading */
		/* File */
		internal void DownloadFile(Uri url, String filePath) {
			// _worker stays null on this path, so the worker does not reset the fields and _error
			// is still set when control returns here.
			TidyUp();
			_url = url;
			_filePath = filePath;
	
			WorkerDownloadFile();
			if (_error != null) {
				throw _error;
			}
			TidyUp();
			return;
		}

		internal void DownloadFileAsync(Uri url, String filePath, Object userToken) {
			TidyUp();
			_url = url;
			_filePath = filePath;
			_userToken = userToken;
			_canceled = false;
			// The thread is stored before Start, so the worker finds _worker non-null at its end
			// and tidies up after raising DownloadFileCompleted.
			_worker = new Thread(new ThreadStart(this.WorkerDownloadFile));
			_worker.Start();

		}

		/* String */
		internal string DownloadString(Uri url) {
			TidyUp();
			_url = url;
			_stringBuilder = new StringBuilder();

			WorkerDownloadString();
			if (_error != null) {
				throw _error;
			}
			string s = _stringBuilder.ToString();
			TidyUp();
			return s;
		}



		/* Downloading */
		/* Download typed object */
		internal T DownloadObject<T>(Uri url) {
			
			TidyUp();
			_url = url;

			// WorkerDownloadObject raises no completion event, so this operation has only a
			// synchronous form.
			T t = this.WorkerDownloadObject<T>();
			if (_error != null)
			{
				throw _error;
			}
			TidyUp();

			return t;
		}

		internal void DownloadStringAsync(Uri url, Object userToken) {
			TidyUp();
			_url = url;
			_stringBuilder = new StringBuilder();
			_userToken = userToken;
			_canceled = false;
			// The text reaches the caller only through DownloadStringCompleted's Result, built
			// from _stringBuilder before the worker tidies up.
			_worker = new Thread(new ThreadStart(this.WorkerDownloadString));
			_worker.Start();

		}



		/* Uploading Binary File */
		internal byte[] UploadFile(Uri url, String method, String filePath) {
			TidyUp();
			_url = url;
			_method = method;
			_filePath = filePath;
			_stringBuilder = null;
			_userToken = null;


			WorkerUploadFile();
			if (_error != null) {
				throw _error;
			}
			byte[] a = _response;
			TidyUp();
			return a;
		}

		internal void UploadFileAsync(Uri url, String method, String filePath, Object userToken) {
			TidyUp();
			_url = url;
			_method = method;
			_filePath = filePath;
			_userToken = userToken;
			_canceled = false;
			// Progress and UploadFileCompleted are raised on the new thread, and the server's
			// reply stays in _response instead of going into the event args.
			_worker = new Thread(new ThreadStart(this.WorkerUploadFile));
			_worker.Start();

		}


		/* Uploading Binary data */
		/* String */
		internal byte[] UploadString(Uri url, String method, String content) {
			TidyUp();
			_url = url;
			_method = method;
			_sendString = content;
			_stringBuilder = new StringBuilder();

			WorkerUploadString();
			if (_error != null) {
				throw _error;
			}
			byte[] a = _response;
			TidyUp();
			return a;
		}


		/* Upload typed objects */
		internal byte[] UploadObject<T>(Uri url, String method, T sendObject) {
			TidyUp();
			_url = url;
			_method = method;
			_sendObject = sendObject;

			this.WorkerUploadObject<T>();
			if (_error != null) {
				throw _error;
			}
			byte[] a = _response;
			TidyUp();
			return a;
		}


		internal void UploadStringAsync(Uri url, String method, String content, Object userToken) {
			TidyUp();
			_url = url;
			_method = method;
			_sendString = content;
			_stringBuilder = new StringBuilder();
			_userToken = userToken;
			_canceled = false;
			_worker = new Thread(new ThreadStart(this.WorkerUploadString));
			_worker.Start();
		}

		/// <summary>
		/// Does nothing unless an asynchronous worker is set. Otherwise it signals cancellation and
		/// polls 20 times at 100 ms, 2 seconds in all, for the worker to finish and clear _worker
		/// through TidyUp. If _worker is still set after that, the thread is aborted, any exception
		/// from Abort is swallowed, and the fields are reset here.
		/// </summary>
		internal void CancelAsync() {
			if (_worker != null) {
				//signal cancel
				_canceled = true;
				//try to shut down thread cleanly over 2 seconds
				for (int i = 0; i < 20; i++) {
					if (_worker == null) {
						break;
					}
					Thread.Sleep(100);
				}
				//if it didn't shut down cleanly, get brutal
				if (_worker != null) {
					try {
						_worker.Abort();
					} catch (Exception) {
					}
					TidyUp();
				}
			}

		}

		/// <summary>
		/// Returns the instance to its idle state before and after each operation; _method and
		/// _response are left as they were.
		/// </summary>
		private void TidyUp() {
			_url = null;
			_filePath = null;
			_stringBuilder = null;
			_userToken = null;
			_error = null;
			_sendObject = null;
			_sendString = null;
			_worker = null;
			_canceled = false;
		}

		/// <summary>
		/// Streams the response body into _filePath, creating or overwriting the file. Progress
		/// reports the running byte total against ContentLength, which HttpWebResponse gives as -1
		/// when the server sends none. A cancel between chunks stops the loop, leaving the bytes
		/// already written in the file.
		/// </summary>
		internal void WorkerDownloadFile() {
			if (_canceled == false) {
				try {
					HttpWebRequest request = (HttpWebRequest)WebRequest.Create(_url);
					HttpWebResponse response = (HttpWebResponse)request.GetResponse();

					/* to find modified date */
					DateTime lastModified = response.LastModified;
					/* to find content-length */
					long n = response.ContentLength;
					using (Stream readerStream = response.GetResponseStream()) {
						using (BinaryReader reader = new BinaryReader(readerStream)) {
							using (FileStream writerStream = new FileStream(_filePath, FileMode.Create)) {
								using (BinaryWriter writer = new BinaryWriter(writerStream)) {
									byte[] buf = new byte[4096];
									int noOfBytesRead;
									long received = 0;
									// The _canceled test comes first, so no further read is issued
									// once cancellation is set; for example a 10000-byte body can
									// arrive as 4096, 4096 and 1808 bytes, reported as 4096, 8192
									// and 10000.
									while ((_canceled == false) && (noOfBytesRead = reader.Read(buf, 0, buf.Length)) > 0) {
										writer.Write(buf, 0, noOfBytesRead);
										received += noOfBytesRead;
										if (DownloadProgressChanged != null) {
											DownloadProgressChanged(this, new DownloadProgressChangedEventArgs(received, n));
										}
                                    }
                                }
                            }
						}
					}

				} catch (Exception e) {
					_error = e;
				}
			}
			if (DownloadFileCompleted != null) {
				DownloadFileCompleted(this, new AsyncCompletedEventArgs(_error, _canceled, _userToken));
			}
			// Only the asynchronous path resets here, because the synchronous caller still needs
			// _error.
			if (_worker != null) {
				TidyUp();
			}
			return;
		}

		/* DeSerialize to an object of type T */
		internal T WorkerDownloadObject<T>()
		{
		    object instanceOfT = null;
            XmlSerializer serializer = new XmlSerializer(typeof(T));
			if (_canceled == false) {
				try {
					HttpWebRequest request = (HttpWebRequest)WebRequest.Create(_url);
					request.Accept = "application/xml";
				    // Timeout is in milliseconds, so the request waits up to 60 seconds for a
				    // response.
				    request.Timeout = 60000;

					HttpWebResponse response = (HttpWebResponse)request.GetResponse();

					/* to find modified date */
					DateTime lastModified = response.LastModified;
					using (Stream readerStream = response.GetResponseStream()) {
					    // The whole body is parsed as XML into a T, and a parse failure lands in
					    // _error like a network failure.
					    instanceOfT = serializer.Deserialize(readerStream);
					}
				} catch (Exception e) {
					_error = e;
				}
			}
			if (_worker != null) {
				TidyUp();
			}
		    return (T) instanceOfT;
		}


		internal void WorkerDownloadString() {
			if (_canceled == false) {
				try {
					HttpWebRequest request = (HttpWebRequest)WebRequest.Create(_url);
					request.Accept = "application/xml";
					HttpWebResponse response = (HttpWebResponse)request.GetResponse();

					/* to find modified date */
					DateTime lastModified = response.LastModified;
					/* to find content-length */
					long n = response.ContentLength;
					using (Stream readerStream = response.GetResponseStream()) {
						using (BinaryReader reader = new BinaryReader(readerStream)) {
							Encoding enc = System.Text.Encoding.GetEncoding("utf-8");
							using (StreamReader tReader = new StreamReader(readerStream, enc)) {
								char[] buf = new char[4096];
								int noOfBytesRead;
								long received = 0;
								while ((_canceled == false) && (noOfBytesRead = tReader.Read(buf, 0, 4096)) > 0) {
									_stringBuilder.Append(new String(buf, 0, noOfBytesRead));
									// Progress counts the decoded characters re-encoded as UTF-8
									// bytes so it is comparable with ContentLength; the two
									// characters "aé" add 3.
									received += enc.GetByteCount(buf, 0, noOfBytesRead);
									if (DownloadProgressChanged != null) {
										DownloadProgressChanged(this, new DownloadProgressChangedEventArgs(received, n));
									}
                                }
                            }
						}
					}
				} catch (Exception e) {
					_error = e;
				}
			}
			if (DownloadStringCompleted != null) {
				// Result holds the text gathered so far even on error or cancellation, so handlers
				// should check Error and Cancelled before using it.
				DownloadStringCompleted(this, new DownloadStringCompletedEventArgs(_error, _canceled, _userToken, _stringBuilder.ToString()));
			}
			if (_worker != null) {
				TidyUp();
			}
		}


		/// <summary>
		/// Sends the file at _filePath as the request body using _method, with a content type
		/// chosen from its extension, then reads the whole reply into _response. Progress reports
		/// the file stream's position against the file's length.
		/// </summary>
		internal void WorkerUploadFile() {
			if (_canceled == false) {
				try {                    
					HttpWebRequest request = (HttpWebRequest)WebRequest.Create(_url);
					request.Method = _method;
					request.AllowWriteStreamBuffering = true;
					request.ContentType = GetBinaryObjectContentType(Path.GetExtension(_filePath));
					request.Accept = "application/xml";					
					using (Stream writerStream = request.GetRequestStream()) {
						/* to find content-length */
						long n = new FileInfo(_filePath).Length;
						using (FileStream readerStream = new FileStream(_filePath, FileMode.Open)) {
							using (BinaryWriter writer = new BinaryWriter(writerStream)) {
								using (BinaryReader reader = new BinaryReader(readerStream)) {
									byte[] buf = new byte[4096];
									int noOfBytesRead;
									while ((_canceled == false) && (noOfBytesRead = reader.Read(buf, 0, buf.Length)) > 0) {
										writer.Write(buf, 0, noOfBytesRead);
										if (UploadProgressChanged != null) {
											UploadProgressChanged(this, new UploadProgressChangedEventArgs(readerStream.Position, n));
										}
                                    }
                                }
                            }
						}
					}
					HttpWebResponse response = (HttpWebResponse)request.GetResponse();
					using (Stream readerStream = response.GetResponseStream()) {
						using (BinaryReader reader = new BinaryReader(readerStream)) {
							_response = ReadToEnd(reader);
						}
					}
				} catch (Exception e) {
					_error = e;
				}
			}
			if (UploadFileCompleted != null) {
				UploadFileCompleted(this, new AsyncCompletedEventArgs(_error, _canceled, _userToken));
			}
			if (_worker != null) {
				TidyUp();
			}
		}


		/* Serialize an object of type T */
		internal void WorkerUploadObject<T>()
		{
			// Serializes _sendObject as UTF-8 XML straight into the request stream and stores the
			// reply bytes in _response.
			XmlSerializer serializer = new XmlSerializer(typeof(T));
			if (_canceled == false) {
				try {
					HttpWebRequest request = (HttpWebRequest)WebRequest.Create(_url);
					request.Method = _method;
					request.AllowWriteStreamBuffering = true;
					request.Accept = "application/xml";
					request.ContentType = "application/xml";

					using (Stream readerStream = request.GetRequestStream()) {
						using (XmlTextWriter textWriter = new XmlTextWriter(readerStream, System.Text.Encoding.UTF8)) {
							serializer.Serialize(textWriter, _sendObject);
							readerStream.Flush();
						}
					}
					HttpWebResponse response = (HttpWebResponse)request.GetResponse();
					using (Stream readerStream = response.GetResponseStream()) {
						using (BinaryReader reader = new BinaryReader(readerStream)) {
							_response = ReadToEnd(reader);
						}
					}
				} catch (Exception e) {
					_error = e;
				}
			}
			if (_worker != null) {
				TidyUp();
			}
		}

		

		/// <summary>
		/// Encodes _sendString into memory first so the total byte count is known for progress,
		/// then copies it to the request stream in 4096-byte chunks.
		/// </summary>
		internal void WorkerUploadString() {
			if (_canceled == false) {
				try {
					HttpWebRequest request = (HttpWebRequest)WebRequest.Create(_url);
					request.Method = _method;
					request.AllowWriteStreamBuffering = true;
					using (Stream readerStream = request.GetRequestStream()) {
						using (MemoryStream ms = new MemoryStream()) {
							// UTF8Encoding(false) omits the byte order mark, so the body holds
							// only the text's bytes; "héllo" becomes 6 bytes, reported as 6 of 6.
							TextWriter tw = new StreamWriter(ms, new UTF8Encoding(false));
							tw.Write(_sendString);
							tw.Flush();
							long n = ms.Length;
							// Rewinding is required: after writing, the position sits at the end,
							// the first read would return 0 and an empty body would be sent.
							ms.Position = 0;
							using (BinaryWriter writer = new BinaryWriter(readerStream)) {
								using (BinaryReader reader = new BinaryReader(ms)) {
									byte[] buf = new byte[4096];
									int noOfBytesRead;
									while ((_canceled == false) && (noOfBytesRead = reader.Read(buf, 0, buf.Length)) > 0) {
										writer.Write(buf, 0, noOfBytesRead);
										if (UploadProgressChanged != null) {
											UploadProgressChanged(this, new UploadProgressChangedEventArgs(ms.Position, n));
										}
                                    }
                                }
                            }
						}
					}
					HttpWebResponse response = (HttpWebResponse)request.GetResponse();
					using (Stream readerStream = response.GetResponseStream()) {
						using (BinaryReader reader = new BinaryReader(readerStream)) {
							_response = ReadToEnd(reader);
						}
					}
				} catch (Exception e) {
					_error = e;
				}
			}
			if (UploadStringCompleted != null) {
				UploadStringCompleted(this, new UploadStringCompletedEventArgs(_error, _canceled, _userToken, _response));
			}
			if (_worker != null) {
				TidyUp();
			}
		}


		/// <summary>
		/// The whole response, however long and in however many packets it comes.
		/// </summary>
		static byte[] ReadToEnd(BinaryReader reader) {
			using (MemoryStream ms = new MemoryStream()) {
				reader.BaseStream.CopyTo(ms);
				return ms.ToArray();
			}
		}

		/// <summary>
		/// Get the MIME content type of a binary file.
		/// </summary>
		/// <param name="fileExtension">The file extension</param>
		/// <returns>The content type</returns>
		internal string GetBinaryObjectContentType(string fileExtension)
		{
			string ContentType;

			switch (fileExtension.ToUpper())
			{
				case ".BMP":
					ContentType = "image/bmp";
					break;
				case ".GIF":
					ContentType = "image/gif";
					break;
				case ".JPEG":
					ContentType = "image/jpeg";
					break;
				case ".PNG":
					ContentType = "image/png";
					break;
				case ".JPG":
					ContentType = "image/jpg";
					break;
				case ".TIF":
					ContentType = "image/tif";
					break;
				default: //default content-type
					ContentType = "application/octet-stream";
					break;
			}

			return ContentType;
		}

	}
}
