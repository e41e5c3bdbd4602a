// Stand-in for SoundFingerprinting: hashing a file, and the realtime query that hashes a stream of
// 5512 Hz blocks, looks each frame up in the reference set and reports a match once the frames
// that agree on one time offset into a track stop coming.
using SoundFingerprinting.Audio;
using SoundFingerprinting.Configuration;
using SoundFingerprinting.Data;
using SoundFingerprinting.InMemory;
using SoundFingerprinting.Query;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace SoundFingerprinting.Command
{
    public class BlockingRealtimeCollection<T>
    {
        internal BlockingCollection<T> Collection { get; }

        public BlockingRealtimeCollection(BlockingCollection<T> collection)
        {
            Collection = collection;
        }
    }

    public class FingerprintCommand
    {
        private string file;
        private SoundFingerprintingAudioService audioService;

        public FingerprintCommand From(string pathToAudioFile)
        {
            file = pathToAudioFile;
            return this;
        }

        public FingerprintCommand UsingServices(SoundFingerprintingAudioService audioService)
        {
            this.audioService = audioService;
            return this;
        }

        public Task<Hashes> Hash()
        {
            return Task.Run(() => new SubFingerprinter(0, 0).Add(audioService.ReadMonoSamplesFromFile(file, SubFingerprinter.SampleRate).Samples));
        }
    }

    public class RealtimeQueryCommand
    {
        /// <summary>A match ends after this many samples without an agreeing frame.</summary>
        private const int MaxGap = SubFingerprinter.SampleRate;
        /// <summary>Fewest agreeing frames, and least share of the frames over the match, that make a match.</summary>
        private const int MinFrames = 10;
        private const double MinDensity = 0.5;

        private BlockingRealtimeCollection<AudioSamples> source;
        private RealtimeQueryConfiguration config = new RealtimeQueryConfiguration();
        private InMemoryModelService modelService;

        private class Run
        {
            public TrackInfo Track;
            public long Offset, First, Last;
            public int Frames;
        }

        public RealtimeQueryCommand From(BlockingRealtimeCollection<AudioSamples> audioSamples)
        {
            source = audioSamples;
            return this;
        }

        public RealtimeQueryCommand WithRealtimeQueryConfig(Func<RealtimeQueryConfiguration, RealtimeQueryConfiguration> amendConfig)
        {
            config = amendConfig(config);
            return this;
        }

        public RealtimeQueryCommand UsingServices(InMemoryModelService modelService)
        {
            this.modelService = modelService;
            return this;
        }

        /// <summary>Runs until the collection completes or the token is cancelled; returns the seconds of audio queried.</summary>
        public Task<double> Query(CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                var hasher = new SubFingerprinter(config.Stride.FirstStride, config.Stride.NextStride);
                var runs = new List<Run>();
                double seconds = 0;
                long end = 0;
                foreach (var block in source.Collection.GetConsumingEnumerable(cancellationToken))
                {
                    Hashes hashes = null;
                    try
                    {
                        if (block.SampleRate != SubFingerprinter.SampleRate)
                            throw new NotSupportedException($"Realtime query takes {SubFingerprinter.SampleRate} Hz audio, not {block.SampleRate} Hz.");
                        hashes = hasher.Add(block.Samples);
                        end += block.Samples.Length;
                        seconds += block.Duration;
                        for (int i = 0; i < hashes.Count; i++)
                            foreach (var (track, position) in modelService.Match(hashes.Values[i]))
                                Extend(runs, track, hashes.Positions[i], position);
                        Report(runs, end);
                    }
                    catch (Exception ex)
                    {
                        config.ErrorCallback?.Invoke(ex, hashes);
                    }
                }
                Report(runs, long.MaxValue);
                return seconds;
            }, cancellationToken);
        }

        /// <summary>Adds a matching frame to the match of its track at about the same offset, or starts one.</summary>
        private static void Extend(List<Run> runs, TrackInfo track, long queryPosition, long trackPosition)
        {
            long offset = queryPosition - trackPosition;
            foreach (var run in runs)
                if (run.Track == track && Math.Abs(run.Offset - offset) <= 2 * SubFingerprinter.Hop && queryPosition - run.Last <= MaxGap)
                {
                    if (run.Last != queryPosition)
                        run.Frames++;
                    run.Last = queryPosition;
                    return;
                }
            runs.Add(new Run { Track = track, Offset = offset, First = queryPosition, Last = queryPosition, Frames = 1 });
        }

        /// <summary>
        /// Ends the matches that have had no frame for MaxGap before position, reporting those that pass.
        /// Frames one pass of a track matches at neighbouring offsets too: of overlapping matches of a
        /// track, only the one with most frames is reported.
        /// </summary>
        private void Report(List<Run> runs, long position)
        {
            foreach (var run in runs.FindAll(r => position == long.MaxValue || position - r.Last > MaxGap + SubFingerprinter.FrameSize))
            {
                if (!runs.Remove(run) || !Dense(run) || runs.Exists(o => Overlap(o, run) && Dense(o) && o.Frames > run.Frames))
                    continue;
                runs.RemoveAll(o => Overlap(o, run));
                var entry = new ResultEntry(run.Track, (double)run.First / SubFingerprinter.SampleRate,
                    (double)(run.First - run.Offset) / SubFingerprinter.SampleRate, (double)(run.Last - run.First + SubFingerprinter.Hop) / SubFingerprinter.SampleRate);
                if (modelService.Contains(run.Track.Id) && (config.ResultEntryFilter == null || config.ResultEntryFilter.Pass(entry)))
                    config.SuccessCallback?.Invoke(entry);
            }
        }

        private bool Dense(Run run) => run.Frames >= MinFrames && run.Frames >= MinDensity * ((run.Last - run.First) / (SubFingerprinter.Hop + config.Stride.NextStride) + 1);

        private static bool Overlap(Run a, Run b) => a.Track == b.Track && a.First <= b.Last && b.First <= a.Last;
    }
}
