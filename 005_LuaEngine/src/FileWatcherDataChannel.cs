using System;
using System.IO;
using System.Text;
using System.Threading;

namespace LuaEngine
{
    /// <summary>
    /// Watches FilePath (a folder, taking the files that match Filter, or one file) and passes the
    /// content of a file that is created, changed or renamed into place to the scripts.
    /// </summary>
    public class FileWatcherDataChannel : IDataChannelReceive
    {
        public string Name { get; set; } = "File Watcher";
        public int Id { get; set; } = -1;
        public int Port { get; set; }
        public string FilePath { get; set; } = "";
        public string Filter { get; set; } = "*.*";
        public bool isEnabled { get; set; } = true;
        public bool LoggingEnabled { get; set; }
        public string Type => "fileWatcher";
        public bool IsConnected => watcher?.EnableRaisingEvents ?? false;

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        private FileSystemWatcher watcher;
        private string lastPath;
        private DateTime lastWrite;

        public FileWatcherDataChannel() { }

        public FileWatcherDataChannel(string filePath, string filter = "*.*")
        {
            FilePath = filePath;
            Filter = filter;
        }

        public void Connect()
        {
            if (watcher != null || !isEnabled)
            {
                return;
            }
            watcher = File.Exists(FilePath)
                ? new FileSystemWatcher(Path.GetDirectoryName(Path.GetFullPath(FilePath)), Path.GetFileName(FilePath))
                : new FileSystemWatcher(FilePath, string.IsNullOrEmpty(Filter) ? "*.*" : Filter);
            watcher.NotifyFilter = NotifyFilters.FileName | NotifyFilters.LastWrite | NotifyFilters.Size;
            watcher.Created += (s, e) => Changed(e.FullPath, e.ChangeType);
            watcher.Changed += (s, e) => Changed(e.FullPath, e.ChangeType);
            watcher.Renamed += (s, e) => Changed(e.FullPath, e.ChangeType);
            watcher.EnableRaisingEvents = true;
        }

        public void Disconnect()
        {
            watcher?.Dispose();
            watcher = null;
        }

        /// <summary>Reads the file (retrying while the writer holds it); an empty read is a truncation mid-write and is skipped.</summary>
        private void Changed(string path, WatcherChangeTypes change)
        {
            byte[] data = null;
            for (int i = 0; i < 10 && data == null; i++)
            {
                try
                {
                    data = File.ReadAllBytes(path);
                }
                catch (FileNotFoundException)
                {
                    return;
                }
                catch (IOException)
                {
                    Thread.Sleep(50);
                }
                catch (UnauthorizedAccessException)
                {
                    return;
                }
            }
            if (data == null || data.Length == 0)
            {
                return;
            }
            // One write raises several events (Created, then Changed once or more): a file is
            // passed on once for each time it was written.
            DateTime written = File.GetLastWriteTimeUtc(path);
            lock (this)
            {
                if (path == lastPath && written == lastWrite)
                {
                    return;
                }
                lastPath = path;
                lastWrite = written;
            }
            if (LoggingEnabled)
            {
                Engine.Logger?.Info($"[LuaEngine] - File watcher {change} {path}: {Encoding.UTF8.GetString(data)}");
            }
            DataReceived?.Invoke(this, new DataReceivedEventArgs { Data = data, Length = data.Length, IP = "", Port = Port, Source = path, Object = new { FullPath = path, Name = Path.GetFileName(path), ChangeType = change.ToString() } });
        }
    }
}
