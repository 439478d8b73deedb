// Stand-in for the paid Rebex FTP/SFTP libraries (Rebex.Net.Ftp, Rebex.Net.Sftp, Rebex.FileLogWriter), which are not
// served. Only the members 033 GalveZo (MELRADEXFtp.vb) calls. Ftp hands each call on to FluentFTP's FtpClient;
// Sftp hands each call on to SSH.NET's SftpClient.
using System;
using System.Collections.Generic;
using System.IO;
using FluentFTP;

namespace Rebex
{
    public enum LogLevel { Verbose = 0, Debug = 10000, Info = 20000, Error = 30000, Off = 40000 }

    /// <summary>Appends the client's log lines to a text file.</summary>
    public class FileLogWriter
    {
        private readonly string _path;
        private readonly object _lock = new object();
        public LogLevel Level { get; set; }
        public FileLogWriter(string path, LogLevel level) { _path = path; Level = level; }
        public void Write(string line)
        {
            lock (_lock) File.AppendAllText(_path, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") + line + Environment.NewLine);
        }
    }
}

namespace Rebex.Net
{
    public enum SslMode { None = 0, Implicit = 1, Explicit = 2 }
    public enum FtpTransferMode { Binary = 0, Ascii = 1 }
    public enum FtpState { Disconnected = 0, Connected = 1, Busy = 2, Disposed = 3 }
    public enum SftpState { Disconnected = 0, Connected = 1, WaitingForData = 2, Busy = 3, Disposed = 4 }
    public enum FtpItemType { File = 0, Directory = 1, Link = 2, Unknown = 3 }
    public enum FtpProxyType { None = 0, Socks4 = 1, Socks4a = 2, Socks5 = 3, HttpConnect = 4, FtpSite = 5, FtpUser = 6, FtpOpen = 7 }
    public enum ProxyType { None = 0, Socks4 = 1, Socks4a = 2, Socks5 = 3, HttpConnect = 4 }

    public class FtpResponse
    {
        public FtpResponse(int code, string description) { Code = code; Description = description; }
        public int Code { get; }
        public string Description { get; }
    }
    public class FtpException : Exception
    {
        public FtpException(string message, Exception inner = null) : base(message, inner)
        {
            // The server's reply code, when the failure was one (FluentFTP carries it on FtpCommandException).
            var cmd = inner as FluentFTP.Exceptions.FtpCommandException;
            int code = 0;
            if (cmd != null) int.TryParse(cmd.CompletionCode, out code);
            Response = new FtpResponse(code, message);
        }
        public FtpResponse Response { get; }
    }
    public class SftpException : Exception
    {
        public SftpException(string message, Exception inner = null) : base(message, inner) { }
    }

    public interface ICertificateVerifier
    {
        /// <summary>True accepts the server certificate.</summary>
        bool Verify(string commonName, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Net.Security.SslPolicyErrors errors);
    }

    public class TlsParameters
    {
        public long AllowedSuites { get; set; }
        public string CommonName { get; set; }
        public int Version { get; set; }
        public ICertificateVerifier CertificateVerifier { get; set; }
    }

    public class Proxy
    {
        public string Host { get; set; }
        public int Port { get; set; }
        public ProxyType ProxyType { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
    }
    public class FtpProxy
    {
        public string Host { get; set; }
        public int Port { get; set; }
        public FtpProxyType ProxyType { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
    }

    public class FtpSettings { public bool UseLargeBuffers { get; set; } }
    public class SftpSettings { public bool UseLargeBuffers { get; set; } public bool DisablePathNormalization { get; set; } }

    public class FtpItemParseEventArgs : EventArgs
    {
        public FtpItemParseEventArgs(string rawLine) { RawLine = rawLine; }
        public string RawLine { get; }
        public FtpItem Item { get; set; }
    }

    public class FtpItem
    {
        public FtpItem(string name, long length, FtpItemType type, DateTime? modified, string symlinkPath)
        {
            Name = name; Length = length; ItemType = type; Modified = modified ?? DateTime.MinValue; SymlinkPath = symlinkPath;
        }
        /// <summary>Raised for each listing line the parser could not read; a handler may set Item.</summary>
        public static event EventHandler<FtpItemParseEventArgs> ItemParse;
        public string Name { get; }
        public long Length { get; }
        public FtpItemType ItemType { get; }
        public DateTime Modified { get; }
        public string SymlinkPath { get; }
        public bool IsDirectory => ItemType == FtpItemType.Directory;
        public bool IsFile => ItemType == FtpItemType.File;

        internal static FtpItem FromListItem(FtpListItem li)
        {
            if (string.IsNullOrEmpty(li.Name) && ItemParse != null)
            {
                var e = new FtpItemParseEventArgs(li.Input);
                ItemParse(null, e);
                return e.Item;
            }
            var type = li.Type == FtpObjectType.Directory ? FtpItemType.Directory : li.Type == FtpObjectType.Link ? FtpItemType.Link : FtpItemType.File;
            return new FtpItem(li.Name, li.Size, type, li.Modified, li.LinkTarget);
        }
    }
    public class FtpItemCollection : List<FtpItem> { }

    public class SftpItem
    {
        public string Name { get; set; }
        public long Length { get; set; }
        public bool IsDirectory { get; set; }
        public bool IsFile { get; set; }
        public DateTime Modified { get; set; }
        public DateTime? LastAccessTime { get; set; }
    }
    public class SftpItemCollection : List<SftpItem> { }

    public class FtpCommandSentEventArgs : EventArgs { public FtpCommandSentEventArgs(string c) { Command = c; } public string Command { get; } }
    public class FtpResponseReadEventArgs : EventArgs { public FtpResponseReadEventArgs(string r) { Response = r; } public string Response { get; } }
    public class FtpStateChangedEventArgs : EventArgs
    {
        public FtpStateChangedEventArgs(FtpState o, FtpState n) { OldState = o; NewState = n; }
        public FtpState OldState { get; } public FtpState NewState { get; }
    }
    public class FtpTransferProgressChangedEventArgs : EventArgs
    {
        public FtpTransferProgressChangedEventArgs(long done, long total, long delta) { BytesTransferred = done; BytesTotal = total; BytesSinceLastEvent = delta; }
        public long BytesTransferred { get; } public long BytesTotal { get; } public long BytesSinceLastEvent { get; }
    }
    public class SftpCommandSentEventArgs : EventArgs { public string Command { get; set; } }
    public class SftpResponseReadEventArgs : EventArgs { public string Response { get; set; } }
    public class SftpStateChangedEventArgs : EventArgs { public SftpState OldState { get; set; } public SftpState NewState { get; set; } }
    public class SftpTransferProgressChangedEventArgs : EventArgs
    {
        public long BytesTransferred { get; set; } public long BytesTotal { get; set; } public long BytesSinceLastEvent { get; set; }
    }

    /// <summary>FTP/FTPS client: each call is handed on to FluentFTP.</summary>
    public class Ftp : IDisposable
    {
        private FtpClient _client;
        private FtpState _state = FtpState.Disconnected;
        private string _host;
        private int _port;
        private SslMode _security;

        public FtpSettings Settings { get; } = new FtpSettings();
        public FtpTransferMode TransferMode { get; set; } = FtpTransferMode.Binary;
        /// <summary>Kept as set; this stand-in doesn't apply it.</summary>
        public int UploadBufferLength { get; set; } = 65536;
        /// <summary>Milliseconds; 0 is no limit.</summary>
        public int Timeout { get; set; }
        /// <summary>Bytes a second; 0 is no limit. Kept as set; this stand-in doesn't apply them.</summary>
        public int MaxDownloadSpeed { get; set; }
        public int MaxUploadSpeed { get; set; }
        public Rebex.FileLogWriter LogWriter { get; set; }
        public FtpProxy Proxy { get; set; }
        public bool Passive { get; set; } = true;
        public string EnabledExtensions => _client == null ? "" : string.Join(", ", _client.Capabilities);

        public event EventHandler<FtpTransferProgressChangedEventArgs> TransferProgressChanged;
        public event EventHandler<FtpCommandSentEventArgs> CommandSent;
        public event EventHandler<FtpResponseReadEventArgs> ResponseRead;
        public event EventHandler<FtpStateChangedEventArgs> StateChanged;

        public FtpState State => _state;

        private void SetState(FtpState s)
        {
            var old = _state; _state = s;
            if (old != s) StateChanged?.Invoke(this, new FtpStateChangedEventArgs(old, s));
        }

        private FtpClient Client
        {
            get
            {
                if (_client == null || _state == FtpState.Disconnected || _state == FtpState.Disposed) throw new FtpException("Not connected.");
                return _client;
            }
        }

        private T Run<T>(Func<FtpClient, T> call)
        {
            var c = Client;
            try { return call(c); }
            catch (FtpException) { throw; }
            catch (Exception ex) when (ex is FluentFTP.Exceptions.FtpException || ex is IOException || ex is TimeoutException || ex is System.Net.Sockets.SocketException)
            { throw new FtpException(ex.Message, ex); }
        }
        private void Run(Action<FtpClient> call) => Run<object>(c => { call(c); return null; });

        public void Connect(string serverName, int serverPort, SslMode security)
        {
            if (Proxy != null && Proxy.ProxyType != FtpProxyType.None) throw new FtpException("FTP proxies are not supported by this stand-in.");
            _host = serverName; _port = serverPort; _security = security;
            _client?.Dispose();
            _client = new FtpClient(serverName) { Port = serverPort > 0 ? serverPort : (security == SslMode.Implicit ? 990 : 21), Credentials = null };
            _client.Config.EncryptionMode = security == SslMode.Implicit ? FtpEncryptionMode.Implicit : security == SslMode.Explicit ? FtpEncryptionMode.Explicit : FtpEncryptionMode.None;
            _client.Config.DataConnectionType = Passive ? FtpDataConnectionType.AutoPassive : FtpDataConnectionType.AutoActive;
            if (Timeout > 0) { _client.Config.ConnectTimeout = Timeout; _client.Config.ReadTimeout = Timeout; _client.Config.DataConnectionReadTimeout = Timeout; }
            _client.LegacyLogger = (level, line) =>
            {
                LogWriter?.Write(line);
                if (line.StartsWith(">")) CommandSent?.Invoke(this, new FtpCommandSentEventArgs(line.TrimStart('>', ' ')));
                else if (line.StartsWith("<")) ResponseRead?.Invoke(this, new FtpResponseReadEventArgs(line.TrimStart('<', ' ')));
            };
            // Without credentials FluentFTP connects and reads the server's features (EnabledExtensions); its Connect
            // ends with a PWD, which a server refuses before the login (530): the connection stands.
            try { _client.Connect(); }
            catch (FluentFTP.Exceptions.FtpCommandException ex) when (ex.CompletionCode == "530" && _client.IsConnected) { }
            catch (Exception ex) { SetState(FtpState.Disconnected); throw new FtpException(ex.Message, ex); }
            SetState(FtpState.Connected);
        }

        /// <summary>Logs in through FluentFTP's own Connect, which opens the connection again with the credentials.</summary>
        public void Login(string userName, string password)
        {
            _client.Credentials = new System.Net.NetworkCredential(userName ?? "anonymous", password ?? "");
            try { _client.Connect(); }
            catch (Exception ex) { SetState(FtpState.Disconnected); throw new FtpException(ex.Message, ex); }
        }

        public string GetCurrentDirectory() => Run(c => c.GetWorkingDirectory());
        public void ChangeDirectory(string path) => Run(c => c.SetWorkingDirectory(path));
        public bool DirectoryExists(string path) => Run(c => c.DirectoryExists(path));
        public bool FileExists(string path) => Run(c => c.FileExists(path));
        public string CreateDirectory(string path) => Run(c => { c.CreateDirectory(path, false); return path; });
        public void RemoveDirectory(string path) => Run(c => c.DeleteDirectory(path));
        public void DeleteFile(string path) => Run(c => c.DeleteFile(path));
        public void Rename(string fromPath, string toPath) => Run(c => c.Rename(fromPath, toPath));
        public long GetFileLength(string path) => Run(c => c.GetFileSize(path));
        public DateTime GetFileDateTime(string path) => Run(c => c.GetModifiedTime(path));
        public void SetFileDateTime(string path, DateTime value) => Run(c => c.SetModifiedTime(path, value));

        public long PutFile(Stream source, string remotePath)
        {
            long start = source.CanSeek ? source.Position : 0;
            Run(c => c.UploadStream(source, remotePath, FtpRemoteExists.Overwrite, true));
            return source.CanSeek ? source.Position - start : 0;
        }

        public FtpItemCollection GetList()
        {
            var list = new FtpItemCollection();
            foreach (var li in Run(c => c.GetListing()))
            {
                var item = FtpItem.FromListItem(li);
                if (item != null) list.Add(item);
            }
            return list;
        }

        /// <summary>Stream that writes to (or reads from) the remote file from the given offset; closing it ends the transfer.</summary>
        public Stream GetUploadStream(string remotePath, SeekOrigin origin, long offset)
        {
            if (origin != SeekOrigin.Begin) throw new NotSupportedException("Only SeekOrigin.Begin is supported.");
            var s = Run(c => offset > 0 ? c.OpenAppend(remotePath, FtpDataType.Binary, false) : c.OpenWrite(remotePath, FtpDataType.Binary, false));
            return new TransferStream(this, s);
        }
        public Stream GetDownloadStream(string remotePath, SeekOrigin origin, long offset)
        {
            if (origin != SeekOrigin.Begin) throw new NotSupportedException("Only SeekOrigin.Begin is supported.");
            var s = Run(c => c.OpenRead(remotePath, FtpDataType.Binary, offset, true));
            return new TransferStream(this, s);
        }

        public void Disconnect()
        {
            if (_client != null && _client.IsConnected) { try { _client.Disconnect(); } catch (Exception ex) { throw new FtpException(ex.Message, ex); } }
            SetState(FtpState.Disconnected);
        }

        public void Dispose()
        {
            _client?.Dispose();
            _client = null;
            SetState(FtpState.Disposed);
        }

        /// <summary>Data stream that reports progress and reads the server's closing reply when closed.</summary>
        private sealed class TransferStream : Stream
        {
            private readonly Ftp _owner;
            private readonly Stream _inner;
            private long _done;
            private bool _closed;
            public TransferStream(Ftp owner, Stream inner) { _owner = owner; _inner = inner; }
            public override bool CanRead => _inner.CanRead;
            public override bool CanSeek => false;
            public override bool CanWrite => _inner.CanWrite;
            public override long Length => _inner.Length;
            public override long Position { get => _done; set => throw new NotSupportedException(); }
            public override void Flush() => _inner.Flush();
            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
            public override void SetLength(long value) => throw new NotSupportedException();
            public override int Read(byte[] buffer, int offset, int count)
            {
                int n = _inner.Read(buffer, offset, count);
                Progress(n);
                return n;
            }
            public override void Write(byte[] buffer, int offset, int count)
            {
                _inner.Write(buffer, offset, count);
                Progress(count);
            }
            private void Progress(int n)
            {
                if (n <= 0) return;
                _done += n;
                _owner.TransferProgressChanged?.Invoke(_owner, new FtpTransferProgressChangedEventArgs(_done, -1, n));
            }
            protected override void Dispose(bool disposing)
            {
                if (disposing && !_closed)
                {
                    _closed = true;
                    _inner.Dispose();
                    var reply = _owner._client.GetReply();
                    if (!reply.Success) throw new FtpException(reply.ErrorMessage);
                }
                base.Dispose(disposing);
            }
        }
    }

    /// <summary>
    /// SFTP client: each call is handed on to SSH.NET. SSH logs in as it connects, so Connect keeps the server and Login
    /// connects. SSH.NET sizes its requests from the server's limits and resolves paths itself, so Settings stay unused;
    /// it raises no command, response or progress events and writes no log.
    /// </summary>
    public class Sftp : IDisposable
    {
        private Renci.SshNet.SftpClient _client;
        private SftpState _state = SftpState.Disconnected;
        private string _host;
        private int _port;
        public SftpSettings Settings { get; } = new SftpSettings();
        /// <summary>Milliseconds; 0 is no limit.</summary>
        public int Timeout { get; set; }
        public Rebex.FileLogWriter LogWriter { get; set; }
        public Proxy Proxy { get; set; }
        public SftpState State => _state == SftpState.Connected && _client?.IsConnected != true ? SftpState.Disconnected : _state;

        public event EventHandler<SftpTransferProgressChangedEventArgs> TransferProgressChanged;
        public event EventHandler<SftpCommandSentEventArgs> CommandSent;
        public event EventHandler<SftpResponseReadEventArgs> ResponseRead;
        public event EventHandler<SftpStateChangedEventArgs> StateChanged;

        private void SetState(SftpState s)
        {
            var old = _state; _state = s;
            if (old != s) StateChanged?.Invoke(this, new SftpStateChangedEventArgs { OldState = old, NewState = s });
        }

        private T Run<T>(Func<Renci.SshNet.SftpClient, T> call)
        {
            if (State != SftpState.Connected) throw new SftpException("Not connected.");
            try { return call(_client); }
            catch (Exception ex) when (ex is Renci.SshNet.Common.SshException || ex is IOException || ex is TimeoutException || ex is System.Net.Sockets.SocketException)
            { throw new SftpException(ex.Message, ex); }
        }
        private void Run(Action<Renci.SshNet.SftpClient> call) => Run<object>(c => { call(c); return null; });
        private Renci.SshNet.Sftp.SftpFileAttributes Attributes(string path) => Run(c => c.Exists(path) ? c.GetAttributes(path) : null);

        public void Connect(string serverName, int serverPort)
        {
            _host = serverName; _port = serverPort > 0 ? serverPort : 22;
        }

        public void Login(string userName, string password)
        {
            var auth = new Renci.SshNet.PasswordAuthenticationMethod(userName ?? "", password ?? "");
            var p = Proxy;
            var info = p == null || p.ProxyType == ProxyType.None
                ? new Renci.SshNet.ConnectionInfo(_host, _port, userName ?? "", auth)
                : new Renci.SshNet.ConnectionInfo(_host, _port, userName ?? "", p.ProxyType == ProxyType.Socks5 ? Renci.SshNet.ProxyTypes.Socks5 : p.ProxyType == ProxyType.HttpConnect ? Renci.SshNet.ProxyTypes.Http : Renci.SshNet.ProxyTypes.Socks4,
                                                  p.Host, p.Port, p.UserName, p.Password, auth);
            if (Timeout > 0) info.Timeout = TimeSpan.FromMilliseconds(Timeout);
            _client?.Dispose();
            _client = new Renci.SshNet.SftpClient(info);
            if (Timeout > 0) _client.OperationTimeout = TimeSpan.FromMilliseconds(Timeout);
            try { _client.Connect(); }
            catch (Exception ex) { SetState(SftpState.Disconnected); throw new SftpException(ex.Message, ex); }
            SetState(SftpState.Connected);
        }

        public string GetCurrentDirectory() => Run(c => c.WorkingDirectory);
        public void ChangeDirectory(string path) => Run(c => c.ChangeDirectory(path));
        public bool DirectoryExists(string path) => Attributes(path)?.IsDirectory == true;
        public bool FileExists(string path) => Attributes(path)?.IsRegularFile == true;
        public string CreateDirectory(string path) => Run(c => { c.CreateDirectory(path); return path; });
        public void RemoveDirectory(string path) => Run(c => c.DeleteDirectory(path));
        public void DeleteFile(string path) => Run(c => c.DeleteFile(path));
        public void Rename(string fromPath, string toPath) => Run(c => c.RenameFile(fromPath, toPath));
        public long GetFileLength(string path) => Run(c => c.GetAttributes(path).Size);
        public DateTime GetFileDateTime(string path) => Run(c => c.GetLastWriteTime(path));
        public void SetFileDateTime(string path, DateTime value) => Run(c => c.SetLastWriteTime(path, value));
        public SftpItemCollection GetList() => GetList("*");

        /// <summary>The current folder's items whose names fit the mask (* and ?).</summary>
        public SftpItemCollection GetList(string mask)
        {
            var fits = new System.Text.RegularExpressions.Regex("^" + System.Text.RegularExpressions.Regex.Escape(mask).Replace(@"\*", ".*").Replace(@"\?", ".") + "$");
            var list = new SftpItemCollection();
            foreach (var f in Run(c => c.ListDirectory(c.WorkingDirectory)))
                if (f.Name != "." && f.Name != ".." && fits.IsMatch(f.Name))
                    list.Add(new SftpItem { Name = f.Name, Length = f.Length, IsDirectory = f.IsDirectory, IsFile = f.IsRegularFile, Modified = f.LastWriteTime, LastAccessTime = f.LastAccessTime });
            return list;
        }

        /// <summary>Seekable streams: 033 sets their Position to resume.</summary>
        public Stream GetStream(string remotePath, FileMode mode, FileAccess access) => Run(c => c.Open(remotePath, mode, access));
        public Stream GetDownloadStream(string remotePath) => Run(c => c.OpenRead(remotePath));

        public void Disconnect()
        {
            if (_client?.IsConnected == true) _client.Disconnect();
            SetState(SftpState.Disconnected);
        }
        public void Dispose()
        {
            _client?.Dispose();
            _client = null;
            _state = SftpState.Disposed;
        }
    }
}
