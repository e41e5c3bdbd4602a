/*
 * An encoder's segment event reaches SegmentChangedEventHandler, which casts the sender to
 * HLSEncoder to name the segment. An added segment writes the encoder's silence asset first and
 * then the segment bytes; a removed one deletes its file. Playlists go through WritePlaylist and
 * RemovePlaylist. Every write passes through WriteFile, and every failure passes through Fail,
 * which logs the message and queues it with the local time. The writtenSilence map is the only
 * state kept between events.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace HLS
{
    /// <summary>
    /// Writes segments and playlists into a folder, for a web server to serve, and deletes each
    /// segment when its encoder reports it removed. Failures are logged and kept in Queue; the
    /// caller never sees them.
    /// </summary>
    public class HLSFileOutput : IHLSOutput
    {
        public HLSFileOutput(string OutputDirectory)
        {
            this.OutputDirectory = OutputDirectory;
        }

        public string OutputDirectory { get; set; }
        public string Name { get; set; }
        public bool Enabled { get; set; } = true;
        public int Id { get; set; } = -1;
        public string Type { get => GetType().Name; }

        /// <summary>
        /// Entries are failure messages paired with the time Fail added them.
        /// </summary>
        private Queue<(string, DateTime)> queue = new Queue<(string, DateTime)>();
        public Queue<(string, DateTime)> Queue => queue;

        public void ClearQueue()
        {
            queue.Clear();
        }

        /// <summary>
        /// Keeps at most 999 entries, dropping the oldest first.
        /// </summary>
        public void AddToQueue(string item)
        {
            if (queue.Count >= 999)
                queue.Dequeue();
            queue.Enqueue((item, DateTime.Now));
        }

        public void Init()
        {
            try
            {
                // A failure here is only logged, and each later WriteFile tries to create the
                // folder again.
                Directory.CreateDirectory(OutputDirectory);
            }
            catch (Exception ex)
            {
                Fail($"cannot create folder {OutputDirectory}", ex);
            }
        }

        public void SegmentChangedEventHandler(object source, SegmentChangedEventArgs args)
        {
            // While disabled, removals are skipped too, so those segment files stay on disk.
            if (!Enabled)
                return;
            // A sender of any other type throws InvalidCastException here.
            HLSEncoder encoder = (HLSEncoder)source;
            string name = encoder.GetSegmentName(args.Segment);
            switch (args.ChangeType)
            {
                case ChangeType.Added:
                    // Time-shifted playlists fill gaps with the encoder's silence asset, so it is
                    // written beside the segments.
                    WriteSilence(encoder);
                    // WriteFile's result is ignored here, so a failed write shows only in the log
                    // and the queue.
                    WriteFile(name, args.Segment.GetBytes());
                    break;
                case ChangeType.Removed:
                    try
                    {
                        File.Delete(Path.Combine(OutputDirectory, name));
                        HLSPackager.Logger?.Info($"[HLSFileOutput] - [{Name}] - Segment {name} deleted");
                    }
                    catch (Exception ex)
                    {
                        Fail($"failed to delete segment {name}", ex);
                    }
                    break;
            }
        }

        // Silence assets written so far, by name: one is written again only when its data changes.
        private readonly Dictionary<string, byte[]> writtenSilence = new Dictionary<string, byte[]>();

        private void WriteSilence(HLSEncoder encoder)
        {
            byte[] data = encoder.SilenceAssetData;
            string name = encoder.SilenceAssetName;
            if (data == null || string.IsNullOrEmpty(name))
                return;
            // The check compares array references. The same array instance is skipped, but a new
            // array holding equal bytes is written again.
            if (writtenSilence.TryGetValue(name, out byte[] written) && written == data)
                return;
            // The name is recorded only after a successful write, so a failed write is tried again
            // on the next added segment.
            if (WriteFile(name, data))
                writtenSilence[name] = data;
        }

        public void WritePlaylist(string name, string body)
        {
            if (!Enabled)
                return;
            // UTF8Encoding(false) writes no byte order mark at the start of the playlist.
            WriteFile(name, new UTF8Encoding(false).GetBytes(body));
        }

        public void RemovePlaylist(string name)
        {
            try
            {
                File.Delete(Path.Combine(OutputDirectory, name));
                HLSPackager.Logger?.Info($"[HLSFileOutput] - [{Name}] - Playlist {name} deleted");
            }
            catch (Exception ex)
            {
                Fail($"failed to delete playlist {name}", ex);
            }
        }

        private bool WriteFile(string name, byte[] data)
        {
            try
            {
                // The folder is created on every write, so one removed after Init is made again.
                Directory.CreateDirectory(OutputDirectory);
                // An existing file of the same name is overwritten.
                File.WriteAllBytes(Path.Combine(OutputDirectory, name), data);
                return true;
            }
            catch (Exception ex)
            {
                Fail($"failed to write {name}", ex);
                return false;
            }
        }

        private void Fail(string what, Exception ex)
        {
            HLSPackager.Logger?.Error($"[HLSFileOutput] - [{Name}] - {what}: {ex.Message}");
            AddToQueue($"[HLSFileOutput] - [{Name}] - {what}: {ex.Message}");
        }

        /// <summary>
        /// No handles are held between calls, so there is nothing to release.
        /// </summary>
        public void Dispose()
        {
        }
    }
}
