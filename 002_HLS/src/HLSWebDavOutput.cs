/*
 * Publishes HLS segments and playlists to a WebDAV server through a WebDavClient that Init builds
 * from BaseAddress. Segment events and playlist writes each start an asynchronous PUT or DELETE
 * and return at once. A continuation logs the outcome later, so no failure ever reaches the
 * caller. File names are passed without a directory prefix, so where they land depends on
 * BaseAddress alone. Failures are logged at two levels: a faulted task as Error, and an
 * unsuccessful HTTP response as Warn with its status code and description. A capped queue of
 * UTC-stamped strings is kept alongside, and Dispose releases the client.
 */
using System;
using System.IO;
using System.Text;
using WebDav;

namespace HLS
{
    public class HLSWebDavOutput : IHLSOutput
    {
        public string BaseAddress { get; set; }
        public string Name { get; set; }

        public string UserName { get; set; }
        public string Password { get; set; }
        public string Type { get => GetType().Name; }
        private WebDavClient _client;
        public bool Enabled { get; set; } = true;

        public int Id { get; set; } = -1;

        public System.Collections.Generic.Queue<(string, DateTime)> Queue => queue;

        private System.Collections.Generic.Queue<(string, DateTime)> queue = new System.Collections.Generic.Queue<(string, DateTime)>();

        public void ClearQueue()
        {
            queue.Clear();
        }

        public void AddToQueue(string item)
        {
            // This is the same 999-entry cap as the SFTP output: at 999 entries the oldest is
            // dropped first. Timestamps here are UTC.
            if (queue.Count >= 999)
            {
                queue.Dequeue();
            }

            queue.Enqueue((item,DateTime.UtcNow));
        }

        public void RemovePlaylist(string name)
        {
            // ContinueWith runs whether the task succeeded or faulted. The Exception check must
            // come first, because reading Result on a faulted task throws an AggregateException
            // inside the continuation. The return keeps the response check from running.
            _client.Delete(name).ContinueWith(task =>
            {
                if (task.Exception != null)
                {
                    HLSPackager.Logger?.Error("WebDav: " + Name + " - Failed to delete playlist " + name, task.Exception);
                    return;
                }
                if (!task.Result.IsSuccessful)
                {
                    HLSPackager.Logger?.Warn("WebDav: " + Name + " - Failed to delete playlist " + name + " Response: " + task.Result.StatusCode + " " + task.Result.Description, task.Exception);
                }
            });
        }

        public void SegmentChangedEventHandler(object source, SegmentChangedEventArgs args)
        {
            HLSEncoder encoder = (HLSEncoder)source;
            switch (args.ChangeType)
            {
                case ChangeType.Added:
                    MemoryStream stream = new MemoryStream(args.Segment.GetBytes());
                    // The continuation captures encoder and args and recomputes the segment name
                    // only for the log message. Nothing awaits the task, so uploads of consecutive
                    // segments can be in flight at the same time.
                    _client.PutFile(encoder.GetSegmentName(args.Segment), stream).ContinueWith(task =>
                    {
                        if (task.Exception != null)
                        {
                            HLSPackager.Logger?.Error("WebDav: " + Name + " - Failed to write segment " + encoder.GetSegmentName(args.Segment), task.Exception);
                        }
                        else
                        {
                            if (!task.Result.IsSuccessful) {
                                HLSPackager.Logger?.Warn("WebDav: " + Name + " - Failed to write segment " + encoder.GetSegmentName(args.Segment) + " Response: " + task.Result.StatusCode + " " + task.Result.Description, task.Exception);
                            }
                        }
                    });
                    break;

                case ChangeType.Removed:
                    // A delete that completes with an unsuccessful status is logged only as a
                    // warning; a thrown exception is logged as an error.
                    _client.Delete(encoder.GetSegmentName(args.Segment)).ContinueWith(task =>
                    {
                        if (task.Exception != null)
                        {
                            HLSPackager.Logger?.Error("WebDav: " + Name + " - Failed to delete segment " + encoder.GetSegmentName(args.Segment), task.Exception);
                        }
                        else
                        {
                            if (!task.Result.IsSuccessful) {
                                HLSPackager.Logger?.Warn("WebDav: " + Name + " - Failed to delete segment " + encoder.GetSegmentName(args.Segment) + " Response: " + task.Result.StatusCode + " " + task.Result.Description, task.Exception);
                            }
                        }
                    });
                    break;
            }
        }

        public void WritePlaylist(string name, string body)
        {
            // Encoding.ASCII turns non-ASCII playlist characters into '?'.
            MemoryStream stream = new MemoryStream(Encoding.ASCII.GetBytes(body));
            _client.PutFile(name, stream).ContinueWith(task =>
            {
                if (task.Exception != null)
                {
                    HLSPackager.Logger?.Error("WebDav: " + Name + " - Failed to write playlist " + name, task.Exception);
                }
                else
                {
                    if (!task.Result.IsSuccessful) {
                        HLSPackager.Logger?.Warn("WebDav: " + Name + " - Failed to write playlist " + name + " Response: " + task.Result.StatusCode + " " + task.Result.Description, task.Exception);
                    }
                }
            });
        }

        public void Init()
        {
            // Requests go through the system proxy settings. Credentials are sent only when both
            // UserName and Password are non-empty; otherwise requests go without credentials. new
            // Uri throws on a null or relative BaseAddress, and nothing here catches it, so Init
            // fails to its caller instead of logging.
            _client = new WebDavClient(new WebDavClientParams
            {
                BaseAddress = new Uri(BaseAddress),
                Proxy = System.Net.WebRequest.GetSystemWebProxy(),
                Credentials = String.IsNullOrEmpty(UserName) || String.IsNullOrEmpty(Password)
                    ? null
                    : new System.Net.NetworkCredential(UserName, Password)
            });
        }

        public void Dispose()
        {
            // The null check lets Dispose run before Init without throwing.
            _client?.Dispose();
        }
    }
}
