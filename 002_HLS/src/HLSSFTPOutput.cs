/*
 * Publishes HLS segments and playlists to an SFTP server over one SftpClient that Init creates and
 * connects. Segment add and remove events from an HLSEncoder become uploads and deletions under
 * OutputDirectory, named by the encoder's GetSegmentName, and playlists are uploaded as ASCII
 * text. Each transfer blocks until done, and any exception from it is caught and logged, not
 * passed to the caller. Before Init, _client is null, so calls fail inside their try blocks and
 * are logged the same way. A capped queue of timestamped strings is kept alongside, and Dispose
 * releases the client.
 */
using log4net;
using Renci.SshNet;
using Renci.SshNet.Common;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace HLS
{
    public class HLSSFTPOutput : IHLSOutput
    {

        public string BaseAddress { get; set; }
        public string OutputDirectory { get; set; }
        public string Name { get; set; }

        public string UserName { get; set; }
        public string Password { get; set; }
        public int Port { get; set; } = 22;
        public string Type { get => GetType().Name; }
        private SftpClient _client;
        public bool Enabled { get; set; } = true;

        public int Id { get; set; } = -1;

        public Queue<(string, DateTime)> Queue => queue;

        private Queue<(string, DateTime)> queue = new Queue<(string, DateTime)>();

        public void ClearQueue()
        {
            queue.Clear();
        }

        public void AddToQueue(string item)
        {
            // Caps the queue at 999 entries: when it already holds 999, the oldest is dropped
            // before the new one is added, so the count stays at 999. Entries carry local time,
            // not UTC.
            if (queue.Count >= 999)
            {
                queue.Dequeue();
            }

            queue.Enqueue((item, DateTime.Now));
        }

        public void RemovePlaylist(string name)
        {
            try
            {
               // Remote paths are joined with a forward slash whatever the local OS;
               // OutputDirectory "live" and name "index.m3u8" give "live/index.m3u8".
               _client.DeleteFile(OutputDirectory + "/" + name);
                HLSPackager.Logger?.Info($"[HLSSFTPOutput] - [{Name}] - Playlist {name} Deleted from SFTP Site");
            }
            catch (Exception ex)
            {
                HLSPackager.Logger?.Error("SFTP: " + Name + " - Failed to delete playlist " + name, ex);
            }
        }

        public void SegmentChangedEventHandler(object source, SegmentChangedEventArgs args)
        {
            // The cast and the switch sit outside any try, so a source that is not an HLSEncoder
            // throws back to the code raising the event. Change types other than Added and Removed
            // are ignored.
            HLSEncoder encoder = (HLSEncoder)source;
            switch (args.ChangeType)
            {
                case ChangeType.Added:
                    // A new stream starts at position 0 over the segment bytes, so UploadFile
                    // sends the whole segment.
                    MemoryStream stream = new MemoryStream(args.Segment.GetBytes());
                    try
                    { 
                        _client.UploadFile(stream, OutputDirectory + "/" + encoder.GetSegmentName(args.Segment));
                        HLSPackager.Logger?.Info($"[HLSSFTPOutput] - [{Name}] - Segment {encoder.GetSegmentName(args.Segment)} uploaded to SFTP Site");
                    }
                    catch (Exception ex)
                    {
                        HLSPackager.Logger?.Error("SFTP: " + Name + " - Failed to write segment " + encoder.GetSegmentName(args.Segment), ex);

                    }
                    break;

                case ChangeType.Removed:
                    try
                    { 
                        _client.DeleteFile(OutputDirectory + "/" + encoder.GetSegmentName(args.Segment));
                        HLSPackager.Logger?.Info($"[HLSSFTPOutput] - [{Name}] - Segment {encoder.GetSegmentName(args.Segment)} Delete from SFTP Site");
                    }
                    catch (Exception ex)
                    {
                        HLSPackager.Logger?.Error("SFTP: " + Name + " - Failed to delete segment " + encoder.GetSegmentName(args.Segment), ex);
                    }
                    break;
            }
        }

        public void WritePlaylist(string name, string body)
        {
            // Encoding.ASCII turns any non-ASCII character in the playlist into '?'.
            MemoryStream stream = new MemoryStream(Encoding.ASCII.GetBytes(body));
            try
            {
                _client.UploadFile(stream, OutputDirectory + "/" + name);
                HLSPackager.Logger?.Info($"[HLSSFTPOutput] - [{Name}] - Playlist {name} uploaded to SFTP Site");
            }
            catch (Exception ex)
            {
                HLSPackager.Logger?.Error("SFTP: " + Name + " - Failed to write playlist " + name, ex);

            }
        }

        /// <summary>
        /// A failed connect (server unreachable, login refused) is logged, as the FTP output logs
        /// its connection test; the calls that follow fail and log on the unconnected client. The
        /// error handler is attached only after a successful connect.
        /// </summary>
        public void Init()
        {
            _client = new SftpClient(BaseAddress,Port, UserName, Password);
            try
            {
                _client.Connect();
                // ErrorOccurred reports faults raised on the client's background connection, which
                // no method call would surface. Exceptions from UploadFile or DeleteFile are
                // caught in each method instead.
                _client.ErrorOccurred += _client_ErrorOccurred;
            }
            catch (Exception ex)
            {
                HLSPackager.Logger?.Error("SFTP Out: " + Name + " - Connection failed", ex);
            }
        }

        private void _client_ErrorOccurred(object sender, ExceptionEventArgs e)
        {
            HLSPackager.Logger?.Error("SFTP Out: SSH connection exception", e.Exception);
        }

        public void Dispose()
        {
            // The null check lets Dispose run before Init without throwing.
            _client?.Dispose();
        }
    }
}
