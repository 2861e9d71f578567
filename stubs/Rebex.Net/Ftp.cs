// Replacement for Rebex.Net's FTP client (a paid library that is not served), with just the
// members 003's pelritoFTP.vb calls, handing on to FluentFTP. Remote paths may use backslashes,
// as the suite writes them; they are sent with forward slashes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using FluentFTP;
using FluentFTP.Proxy.SyncProxy;

namespace Rebex.Net
{
    public enum FtpState { Disconnected, Ready }
    public enum FtpTransferType { Ascii, Binary }
    public enum FtpProxyType { None, Socks4, Socks4a, Socks5, HttpConnect }
    public enum FtpProxyAuthentication { None, Basic }

    public class FtpProxy
    {
        public FtpProxy(FtpProxyType proxyType, string host, int port, NetworkCredential credentials)
        {
            ProxyType = proxyType;
            Host = host;
            Port = port;
            Credentials = credentials;
            AuthenticationMethod = FtpProxyAuthentication.Basic;
        }
        public FtpProxyType ProxyType { get; private set; }
        public string Host { get; private set; }
        public int Port { get; private set; }
        public NetworkCredential Credentials { get; private set; }
        public FtpProxyAuthentication AuthenticationMethod { get; set; }
    }

    public class FtpItem
    {
        public string Name { get; internal set; }
        public long Size { get; internal set; }
        public bool IsDirectory { get; internal set; }
        public bool IsFile { get; internal set; }
    }

    public class FtpList : IEnumerable<FtpItem>
    {
        readonly List<FtpItem> _items;
        internal FtpList(List<FtpItem> items) { _items = items; }
        public IEnumerator<FtpItem> GetEnumerator() { return _items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class Ftp
    {
        FtpClient _client;
        string _host;
        int _port;

        public bool Passive { get; set; } = true;
        public Encoding Encoding { get; set; } = Encoding.UTF8;
        public FtpProxy Proxy { get; set; }
        /// <summary>
        /// Stored but never read in this stub, so no keep-alive commands are sent during a
        /// transfer. In Rebex a nonzero interval makes the client send them over the control
        /// connection while data moves.
        /// </summary>
        public int KeepAliveDuringTransferInterval { get; set; }
        FtpDataType _dataType = FtpDataType.Binary;

        public FtpState State
        {
            // Connect here only probes the port, so State stays Disconnected until Login has
            // connected the FluentFTP client. In Rebex, State is already Ready once Connect
            // returns.
            get { return _client != null && _client.IsConnected ? FtpState.Ready : FtpState.Disconnected; }
        }

        static string Remote(string path) { return System.Text.RegularExpressions.Regex.Replace(path.Replace('\\', '/'), "/+", "/"); }

        /// <summary>Checks that the server answers; the session itself opens at Login.</summary>
        public void Connect(string host, int port)
        {
            string target = Proxy == null || Proxy.ProxyType == FtpProxyType.None ? host : Proxy.Host;
            int targetPort = Proxy == null || Proxy.ProxyType == FtpProxyType.None ? port : Proxy.Port;
            using (var probe = new TcpClient()) { probe.Connect(target, targetPort); }
            _host = host;
            _port = port;
        }

        public void Login(string user, string password)
        {
            _client = NewClient();
            _client.Host = _host;
            _client.Port = _port;
            _client.Credentials = new NetworkCredential(user, password);
            _client.Encoding = Encoding;
            _client.Config.DataConnectionType = Passive ? FtpDataConnectionType.AutoPassive : FtpDataConnectionType.AutoActive;
            _client.Connect();
        }

        FtpClient NewClient()
        {
            if (Proxy == null || Proxy.ProxyType == FtpProxyType.None) return new FtpClient();
            var profile = new FtpProxyProfile { ProxyHost = Proxy.Host, ProxyPort = Proxy.Port };
            if (Proxy.AuthenticationMethod != FtpProxyAuthentication.None) profile.ProxyCredentials = Proxy.Credentials;
            switch (Proxy.ProxyType)
            {
                case FtpProxyType.Socks4: return new FtpClientSocks4Proxy(profile);
                case FtpProxyType.Socks4a: return new FtpClientSocks4aProxy(profile);
                case FtpProxyType.Socks5: return new FtpClientSocks5Proxy(profile);
                default: return new FtpClientHttp11Proxy(profile);
            }
        }

        public void SetTransferType(FtpTransferType type)
        {
            _dataType = type == FtpTransferType.Binary ? FtpDataType.Binary : FtpDataType.ASCII;
            _client.Config.UploadDataType = _dataType;
            _client.Config.DownloadDataType = _dataType;
            _client.Encoding = Encoding;
        }

        public void Disconnect()
        {
            if (_client != null) _client.Disconnect();
        }

        public void CreateDirectory(string path) { _client.CreateDirectory(Remote(path)); }

        public long PutFile(string localPath, string remotePath)
        {
            // A failure here raises InvalidOperationException, where Rebex raises its own
            // FtpException. The returned length is the remote size asked of the server after the
            // transfer, not a count of the bytes this transfer moved, as Rebex returns. GetFile
            // below works the same way.
            if (_client.UploadFile(localPath, Remote(remotePath), FtpRemoteExists.Overwrite, true) != FtpStatus.Success)
                throw new InvalidOperationException("Upload failed: " + remotePath);
            return GetFileLength(remotePath);
        }

        public long GetFile(string remotePath, string localPath)
        {
            if (_client.DownloadFile(localPath, Remote(remotePath), FtpLocalExists.Overwrite) != FtpStatus.Success)
                throw new InvalidOperationException("Download failed: " + remotePath);
            return GetFileLength(remotePath);
        }

        public long GetFileLength(string remotePath)
        {
            long size = _client.GetFileSize(Remote(remotePath));
            if (size < 0) throw new InvalidOperationException("No such file: " + remotePath);
            return size;
        }

        public void Rename(string fromPath, string toPath) { _client.Rename(Remote(fromPath), Remote(toPath)); }

        public void ChangeDirectory(string path) { _client.SetWorkingDirectory(Remote(path)); }

        public FtpList GetList()
        {
            return new FtpList(_client.GetListing().Select(i => new FtpItem
            {
                Name = i.Name,
                Size = i.Size,
                IsDirectory = i.Type == FtpObjectType.Directory,
                IsFile = i.Type == FtpObjectType.File
            }).ToList());
        }

        /// <summary>The names of the files in the current folder.</summary>
        public string[] GetNameList()
        {
            return _client.GetNameListing().Select(n => n.Substring(n.LastIndexOf('/') + 1)).ToArray();
        }

        public void DeleteFile(string remotePath) { _client.DeleteFile(Remote(remotePath)); }

        public DateTime GetFileDateTime(string remotePath) { return _client.GetModifiedTime(Remote(remotePath)); }
    }
}
