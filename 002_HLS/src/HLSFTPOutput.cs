/*
 * Publishes HLS segments and playlists to an FTP server, building one FtpWebRequest for each
 * upload, delete or listing. Init stores the credentials and probes OutputDirectory with a
 * directory listing, and later requests reuse those credentials, so Init has to run first. Segment
 * events from an HLSEncoder become uploads and deletes under OutputDirectory, and WritePlaylist
 * uploads playlist text the same way. The outcome of each request sets the connection flag, which
 * Connected reports only while the output is enabled. Failures are logged and not rethrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace HLS {
    public class HLSFTPOutput : IHLSOutput, IDisposable {
        /// <summary>
        /// Null until Init runs; CreateFtpRequest copies it onto every request.
        /// </summary>
        private NetworkCredential _credentials;
        bool _connected;
        bool _enabled = true;
        public HLSFTPOutput() {
            Connected = false;
        }
        public string BaseAddress { get; set; }
        public string OutputDirectory { get; set; }
        public bool Enabled {
            get {
                return _enabled;
            }
            set {
                _enabled = value;
                // Disabling also clears the stored flag, so after re-enabling, Connected stays
                // false until the next request succeeds.
                if (!value) {
                    Connected = false;
                }
            }
        }
        public string Name { get; set; }
        public int Port { get; set; } = 21;
        public string UserName { get; set; }
        public string Password { get; set; }
        public bool Connected {
            get {
                return _connected && Enabled;
            }
            private set {
                _connected = value;
            }
        }
        public int Id { get; set; } = -1;
        public string Type {
            get { return GetType().Name; }
        }
        private Queue<(String, DateTime)> queue = new Queue<(String, DateTime)>();
        public Queue<(string, DateTime)> Queue {
            get {
                return queue;
            }
        }
        public void ClearQueue() {
            queue.Clear();
        }
        /// <summary>
        /// Any failure, including a file that isn't there, lands in the catch, which marks the
        /// output disconnected and logs the error.
        /// </summary>
        public void RemovePlaylist(string name) {								 
            try {
                using (WebResponse response = CreateFtpRequest(OutputDirectory + "/" + name, WebRequestMethods.Ftp.DeleteFile).GetResponse()) {
                    Connected = true;
                }
                HLSPackager.Logger?.Info($"[HLSFTPOutput] - [{Name}] - Playlist {name} Deleted from FTP Site");
            } catch (Exception ex) {
                Connected = false;
                HLSPackager.Logger?.Error($"FTP: {Name} - Failed to delete playlist {name}", ex);				
            }
        }
        public void SegmentChangedEventHandler(object source, SegmentChangedEventArgs args) {
            if (!Enabled) {
                return;
            }
            // The event source must be an HLSEncoder, because it supplies the segment's file name.
            HLSEncoder encoder = (HLSEncoder)source;
            switch (args.ChangeType) {
                case ChangeType.Added:
                    // The bytes are the optional ID3 tag followed by the audio payload. UploadData
                    // catches its own failures, so none escape to the event raiser.
                    byte[] segmentBytes = args.Segment.GetBytes();
                    UploadData(encoder.GetSegmentName(args.Segment), segmentBytes);
                    break;
                case ChangeType.Removed:
                    try {
                        using (WebResponse response = CreateFtpRequest(OutputDirectory + "/" + encoder.GetSegmentName(args.Segment), WebRequestMethods.Ftp.DeleteFile).GetResponse()) {
                            Connected = true;
                        }
                        HLSPackager.Logger?.Info($"[HLSFTPOutput] - [{Name}] - Segment {encoder.GetSegmentName(args.Segment)} Deleted from FTP Site");
                    } catch (Exception ex) {
                        Connected = false;
                        HLSPackager.Logger?.Error($"FTP: {Name} - Failed to delete segment {encoder.GetSegmentName(args.Segment)}", ex);
                    }
                    break;
                default:
                    break;
            }
        }
        public void WritePlaylist(string name, string body) {
            if (!Enabled) {
                return;
            }
            // The playlist text is encoded as ASCII and uploaded as OutputDirectory/name.
            byte[] byteArray = System.Text.Encoding.ASCII.GetBytes(body);
            UploadData(name, byteArray);
        }
        /// <summary>
        /// ContentLength is set before the whole array is written to the request stream.
        /// GetResponse then waits for the server to confirm, and only after that is the output
        /// marked connected. Any exception marks it disconnected instead.
        /// </summary>
        private void UploadData(string fileName, byte[] data) {
            try {
                FtpWebRequest request = CreateFtpRequest(OutputDirectory + "/" + fileName, WebRequestMethods.Ftp.UploadFile);
                request.ContentLength = data.Length;
                using (Stream stream = request.GetRequestStream()) {
                    stream.Write(data, 0, data.Length);
                }
                using (WebResponse writeRequestResponse = request.GetResponse())
                {
                    Connected = true;
                }
                HLSPackager.Logger?.Info($"[HLSFTPOutput] - [{Name}] - Segment {fileName} uploaded to FTP Site");
            } catch (Exception ex) {
                Connected = false;
                HLSPackager.Logger?.Error($"FTP: {Name} - Failed to upload file {fileName}", ex);
            }
        }
        private FtpWebRequest CreateFtpRequest(string path, string method) {
            FtpWebRequest request = (FtpWebRequest)FtpWebRequest.Create(Port == 21
                ? "ftp://" + BaseAddress + "/" + path
                : string.Format("ftp://{0}:{1}/{2}", BaseAddress, Port, path));
            request.Method = method;
            request.Credentials = _credentials;
            request.UsePassive = true; //ftp transfer in passive mode. need for web host
            // Binary mode sends segment bytes unchanged. With KeepAlive off, each request opens
            // and closes its own control connection.
            request.UseBinary = true;
            request.KeepAlive = false;
            return request;
        }
        /// <summary>
        /// Must run before any upload or delete so that requests carry credentials. The listing
        /// serves only as a connection test, and its content is ignored.
        /// </summary>
        public void Init() {
            _credentials = new NetworkCredential(UserName, Password);
            try {
                using (WebResponse response = CreateFtpRequest(OutputDirectory, WebRequestMethods.Ftp.ListDirectory).GetResponse()) {
                    Connected = true;
                }
                HLSPackager.Logger?.Info($"[HLSFTPOutput] - [{Name}] - Connected Successfully");
            } catch (Exception ex) {
                Connected = false;
                HLSPackager.Logger?.Error("FTP Out: Connection test failed", ex);
            }
        }																				
        public void Dispose() {
            
        }
    }
}
