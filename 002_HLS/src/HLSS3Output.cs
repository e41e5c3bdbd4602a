/*
 * Publishes HLS segments, playlists and an encoder's filler asset to an S3 bucket, keying each
 * object as S3Directory, a slash, then the file name. Init builds the S3 client from the region
 * name and keys; before that, and whenever Enabled is false, the write and delete paths return
 * without sending anything. Each request runs as a thread-pool task recorded in a shared pending
 * set, so callers never block, and Flush can wait for unfinished tasks at shutdown. Failures are
 * logged and also appended to a capped message queue. The filler asset is cached by name and array
 * so it is sent once per data change.
 */
using Amazon;
using Amazon.Runtime;
using Amazon.S3;
using Amazon.S3.Model;
using Amazon.S3.Transfer;
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;

namespace HLS {
    public class HLSS3Output : IHLSOutput, IDisposable, IFlushableHLSOutput {
        private Amazon.S3.Transfer.TransferUtility fileTransferUtility;
        private Amazon.S3.AmazonS3Client s3Client;

        // S3 calls run on the thread pool without blocking the caller. They are tracked so
        // shutdown can still wait for a final playlist write.
        private readonly ConcurrentDictionary<Task, byte> _pending = new ConcurrentDictionary<Task, byte>();

        /// <summary>
        /// The task goes into the pending set before the removal continuation is attached, so a
        /// task that finishes at once is removed only after it was inserted and is never left
        /// behind. The byte value is unused, because the dictionary serves only as a concurrent
        /// set.
        /// </summary>
        private void Track(Func<Task> work) {
            var task = Task.Run(work);
            _pending[task] = 0;
            task.ContinueWith(t => { _pending.TryRemove(t, out _); }, TaskContinuationOptions.ExecuteSynchronously);
        }

        // Blocks (bounded) until all in-flight S3 calls complete. Used during shutdown.
        public bool Flush(TimeSpan timeout) {
            // Only tasks pending at this moment are waited on; work started afterwards is not
            // covered by this flush.
            Task[] snapshot = _pending.Keys.ToArray();
            if (snapshot.Length == 0) {
                return true;
            }
            bool done;
            try {
                done = Task.WaitAll(snapshot, timeout);
            } catch (AggregateException ex) {
                // Every task reached a final state, but a faulted one stored nothing, so the
                // flush failed.
                HLSPackager.Logger?.Error($"[HLSS3Output] - [{Name}] - S3 request failed: {ex.InnerException?.Message}");
                return false;
            }
            // On a timeout this returns false, after counting the tasks that had not finished when
            // the wait ended.
            if (!done) {
                HLSPackager.Logger?.Error($"[HLSS3Output] - [{Name}] - {snapshot.Count(t => !t.IsCompleted)} S3 request(s) still running after {timeout.TotalSeconds:F0}s; stopping without them");
            }
            return done;
        }

        public string Name { get; set; }
        public int Id { get; set; } = -1;
        public bool Enabled { get; set; } = true;
        public string BucketName { get; set; }
        public string S3Directory { get; set; } = "";
        public string S3SecretKey { get; set; }
        public string S3AccessKey { get; set; }
        public string RegionEndpoint { get; set; }
        public static IEnumerable<string> AvailableEndpoints {
            // Yields the region system names the SDK knows, which is the form the RegionEndpoint
            // string property is resolved from in Init.
            get { return Amazon.RegionEndpoint.EnumerableAllRegions.Select(ep => ep.SystemName); }
        }
        public string Type {
            get { return GetType().Name; }
        }
        public void Dispose() {
            fileTransferUtility.Dispose();			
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
        public int QueueCount {
            get {
                return queue.Count;
            }
        }
        /// <summary>
        /// Keeps at most 999 entries. At 999 the oldest entry is dropped before the new one is
        /// added, so the count stays at 999. Each entry is stamped with local time.
        /// </summary>
        public void AddToQueue(string item) {
            if (queue.Count >= 999) {
                queue.Dequeue();
            }
            queue.Enqueue((item, DateTime.Now));
        }

        public void Init() {
            // RegionEndpoint here is the string property, resolved to the SDK region object by its
            // system name.
            RegionEndpoint endpoint = Amazon.RegionEndpoint.GetBySystemName(RegionEndpoint);
            s3Client = new AmazonS3Client(S3AccessKey, S3SecretKey, endpoint);
            fileTransferUtility = new TransferUtility(s3Client);
        }
        public void RemovePlaylist(string name) {
            if (s3Client is null || (!Enabled)) {
                return;
            }
            // Only 204 No Content counts as a successful delete. Unlike segment deletes, a
            // successful playlist delete is also added to the queue.
            DeleteObjectRequest request = new DeleteObjectRequest {
                BucketName = BucketName,
                Key = S3Directory + "/" + name
            };
            Track(async () => {
                try {
                    var response = s3Client.DeleteObject(request);
                    if(response.HttpStatusCode == System.Net.HttpStatusCode.NoContent) { //file was deleted successfully
                        HLSPackager.Logger?.Info("[HLSS3Output] - [" + Name + "] - File deleted from S3 with key: " + name);
                        AddToQueue("[HLSS3Output] - [" + Name + "] - File deleted from S3 with key: " + name);
                    } else {
                        HLSPackager.Logger?.Info($"[HLSS3Output] - [{Name}] - Failed to delete file. HTTP status code: {response.HttpStatusCode}");
                        AddToQueue($"[HLSS3Output] - [{Name}] - Failed to delete file. HTTP status code: {response.HttpStatusCode}");
                    }
                } catch (AmazonS3Exception ex) {
                    HLSPackager.Logger?.Error("[HLSS3Output] - [" + Name + "] - Error deleting file: " + ex.Message);
                    AddToQueue("[HLSS3Output] - [" + Name + "] - Error deleting file from S3: " + ex.Message);
                }
            });
        }
        /// <summary>
        /// Enabled and Init are not checked here; each helper returns early instead, so a disabled
        /// output sends nothing for these events.
        /// </summary>
        public void SegmentChangedEventHandler(object source, SegmentChangedEventArgs args) {
            HLSEncoder encoder = (HLSEncoder)source;
            switch(args.ChangeType) {
                case ChangeType.Added:
                    // The filler asset is uploaded before the segment that may reference it; the cache
                    // makes repeat calls a no-op, and changed filler data re-uploads under the same name.
                    EnsureSilenceUploaded(encoder);
                    // These try blocks only catch errors raised while a request is being prepared.
                    // Once Track has queued the S3 call, its failures are handled inside the task.
                    MemoryStream segmentStream = new MemoryStream(args.Segment.GetBytes());
                    try {
                        UploadSegment(segmentStream, encoder.GetSegmentName(args.Segment), args.Segment);
                    } catch (Exception e) {
                        HLSPackager.Logger?.Error($"[HLSS3Output] - [{Name}] - Failed to upload segment {encoder.GetSegmentName(args.Segment)}: {e.Message}");
                        AddToQueue($"[HLSS3Output] - [{Name}] - Failed to upload segment {encoder.GetSegmentName(args.Segment)}: {e.Message}");
                    }
                    break;
                case ChangeType.Removed:
                    try {
                        DeleteSegment(encoder.GetSegmentName(args.Segment));
                    } catch (Exception e) {
                        HLSPackager.Logger?.Error($"[HLSS3Output] - [{Name}] - Failed to delete segment {encoder.GetSegmentName(args.Segment)}: {e.Message}");
                        AddToQueue($"[HLSS3Output] - [{Name}] - Failed to delete segment {encoder.GetSegmentName(args.Segment)}: {e.Message}");
                    }
                    break;
                default:
                    break;
            }
        }

        // Cached per output so each distinct filler asset name uploads once per data change.
        private readonly Dictionary<string, byte[]> _uploadedSilence = new Dictionary<string, byte[]>();

        /// <summary>
        /// The cache test compares array references. A new array from the encoder therefore counts
        /// as changed even if its bytes match, and it triggers another upload under the same key.
        /// </summary>
        private void EnsureSilenceUploaded(HLSEncoder encoder) {
            byte[] silenceData = encoder.SilenceAssetData;
            string silenceName = encoder.SilenceAssetName;
            // Before Init or while disabled UploadSilence sends nothing, so nothing is recorded.
            if (silenceData is null || string.IsNullOrEmpty(silenceName) || s3Client is null || (!Enabled)) {
                return;
            }
            lock (_uploadedSilence) {
                if (_uploadedSilence.TryGetValue(silenceName, out byte[] existing) && existing == silenceData) {
                    return; // already in S3
                }
                // Record before uploading so concurrent segments don't start duplicate uploads.
                _uploadedSilence[silenceName] = silenceData;
            }
            UploadSilence(silenceData, silenceName);
        }

        // Uploads an asset that is not one of the rolling segments, so DeleteSegment never
        // removes it.
        private void UploadSilence(byte[] data, string silenceName) {
            if (s3Client is null || (!Enabled)) {
                return;
            }
            // Each upload wraps the filler bytes in a fresh stream. The content type is audio/mp3
            // for a .mp3 name and audio/aac for anything else.
            PutObjectRequest request = new PutObjectRequest {
                BucketName = BucketName,
                Key = S3Directory + "/" + silenceName,
                InputStream = new MemoryStream(data),
                ContentType = silenceName.EndsWith(".mp3") ? "audio/mp3" : "audio/aac"
            };
            Track(async () => {
                try {
                    var response = await s3Client.PutObjectAsync(request);
                    if (response.HttpStatusCode == System.Net.HttpStatusCode.OK) {
                        HLSPackager.Logger?.Info($"[HLSS3Output] - [{Name}] - Silence asset {silenceName} uploaded to S3 ({data.Length} bytes)");
                    } else {
                        HLSPackager.Logger?.Error($"[HLSS3Output] - [{Name}] - Failed to upload silence asset {silenceName} to S3. HTTP status code: {response.HttpStatusCode}");
                        AddToQueue($"[HLSS3Output] - [{Name}] - Failed to upload silence asset {silenceName} to S3. HTTP status code: {response.HttpStatusCode}");
                        // Dropping the cache entry lets the next added segment try the upload
                        // again.
                        ForgetSilence(silenceName, data);
                    }
                } catch (AmazonS3Exception ex) {
                    HLSPackager.Logger?.Error("[HLSS3Output] - [" + Name + "] - Error uploading silence asset to S3: " + ex.Message);
                    AddToQueue("[HLSS3Output] - [" + Name + "] - Error uploading silence asset to S3: " + ex.Message);
                    ForgetSilence(silenceName, data);
                }
            });
        }

        /// <summary>
        /// Removes the entry only if it still holds this exact array, so a failed older upload
        /// can't discard a newer filler asset recorded in the meantime.
        /// </summary>
        private void ForgetSilence(string silenceName, byte[] data) {
            lock (_uploadedSilence) {
                if (_uploadedSilence.TryGetValue(silenceName, out byte[] cached) && cached == data) {
                    _uploadedSilence.Remove(silenceName); // let the next segment retry the upload
                }
            }
        }

        /// <summary>
        /// A null segment is allowed and skips the metadata. Times are written in round-trip
        /// format, and the length with three decimals in invariant culture, so 6 seconds becomes
        /// 6.000.
        /// </summary>
        private void UploadSegment(Stream stream, string segmentName, HLSSegment segment) {
            if (s3Client is null || (!Enabled)) {
                return;
            }
            PutObjectRequest request = new PutObjectRequest {
                BucketName = BucketName,
                Key = S3Directory + "/" + segmentName,
                InputStream = stream,
                ContentType = segmentName.EndsWith(".mp3") ? "audio/mp3" : "audio/aac"
            };
            if (segment != null) {
                request.Metadata.Add("pdt-utc", segment.CreatedAtUtc.ToString("o"));
                request.Metadata.Add("wallclock-utc", segment.WallClockUtc.ToString("o"));
                request.Metadata.Add("segment-index", segment.SegmentIndex.ToString());
                request.Metadata.Add("segment-length-sec", segment.SegmentLength.ToString("F3", CultureInfo.InvariantCulture));
            }
            Track(async () => {
                try {
                    var response = await s3Client.PutObjectAsync(request);
                    // Only 200 OK counts as success; other statuses are logged and queued, and
                    // nothing is retried.
                    if(response.HttpStatusCode == System.Net.HttpStatusCode.OK) {
                        HLSPackager.Logger?.Info("[HLSS3Output] - [" + Name + "] - Segment " + segmentName + " uploaded to S3");
                    } else {
                        HLSPackager.Logger?.Error($"[HLSS3Output] - [{Name}] - Failed to upload segment {segmentName} to S3. HTTP status code: {response.HttpStatusCode}");
                        AddToQueue($"[HLSS3Output] - [{Name}] - Failed to upload segment {segmentName} to S3. HTTP status code: {response.HttpStatusCode}");
                    }
                } catch (AmazonS3Exception ex) {
                    HLSPackager.Logger?.Error("[HLSS3Output] - [" + Name + "] - Error writing Segment to S3: " + ex.Message);
                    AddToQueue("[HLSS3Output] - [" + Name + "] - Error writing Segment to S3: " + ex.Message);
                }
            });
        }
        /// <summary>
        /// Deletes the object for one rolling segment. S3 answers 204 on success, which is the only
        /// status treated as deleted.
        /// </summary>
        private void DeleteSegment(string segmentName) {
            if (s3Client is null || (!Enabled)) {
                return;
            }
            DeleteObjectRequest request = new DeleteObjectRequest {
                BucketName = BucketName,
                Key = S3Directory + "/" + segmentName
            };
            Track(async () => {
                try {
                    var response = await s3Client.DeleteObjectAsync(request);
                    if (response.HttpStatusCode == System.Net.HttpStatusCode.NoContent) { //file was deleted successfully
                        HLSPackager.Logger?.Info("[HLSS3Output] - [" + Name + "] - Segment " + segmentName + " deleted from S3");
                    } else {
                        HLSPackager.Logger?.Error($"[HLSS3Output] - [{Name}] - Failed to delete segment {segmentName} from S3. HTTP status code: {response.HttpStatusCode}");
                        AddToQueue($"[HLSS3Output] - [{Name}] - Failed to delete segment {segmentName} from S3. HTTP status code: {response.HttpStatusCode}");
                    }
                } catch (AmazonS3Exception ex) {
                    HLSPackager.Logger?.Error("[HLSS3Output] - [" + Name + "] - Error deleting segment from S3: " + ex.Message);
                    AddToQueue("[HLSS3Output] - [" + Name + "] - Error deleting segment from S3: " + ex.Message);
                }
            });
        }

        public void WritePlaylist(string name, string body) {
            if (s3Client is null || (!Enabled)) {
                return;
            }
            // With S3Directory live and name index.m3u8, the key is live/index.m3u8; the empty
            // default directory gives /index.m3u8. S3 replaces any object already stored under
            // that key.
            PutObjectRequest request = new PutObjectRequest {
                BucketName = BucketName,
                Key = S3Directory + "/" + name,
                ContentBody = body,
                ContentType = "application/x-mpegURL"
            };
            // Tracking the write lets Flush wait for the final playlist at shutdown.
            Track(async () => {
                try {
                    var response = s3Client.PutObject(request);
                    if(response.HttpStatusCode == System.Net.HttpStatusCode.OK) {
                        HLSPackager.Logger?.Info("[HLSS3Output] - [" + Name + "] - Playlist written to S3 with key: " + name);
                    } else {
                        HLSPackager.Logger?.Error($"[HLSS3Output] - [{Name}] - Failed to write string to S3. HTTP status code: {response.HttpStatusCode}");
                        AddToQueue($"[HLSS3Output] - [{Name}] - Failed to write string to S3. HTTP status code: {response.HttpStatusCode}");
                    }
                } catch (AmazonS3Exception ex) {
                    HLSPackager.Logger?.Error("[HLSS3Output] - [" + Name + "] - Error writing playlist to S3: " + ex.Message);
                    AddToQueue("[HLSS3Output] - [" + Name + "] - Error writing playlist to S3: " + ex.Message);
                }
            });
        }
    }
}
