/*
 * Defines the contract HLS outputs implement: setup, an enable switch, identity, segment-change
 * handling, writing and removing named playlists, and a clearable queue of playlist expirations.
 */
using log4net;
using log4net.Config;
using System;
using System.Collections.Generic;

namespace HLS
{
    public interface IHLSOutput : IDisposable
    {
        void Init();
        bool Enabled { get; set; }
        string Name { get; set; }
        int Id { get; set; }
        string Type { get; }
        void SegmentChangedEventHandler(object source, SegmentChangedEventArgs args);
        void WritePlaylist(string name, string body);
        void RemovePlaylist(string name);
        Queue<(string playlistName, DateTime expiration)> Queue { get; }
        void ClearQueue();
    }

    /// <summary>
    /// Kept apart from IHLSOutput, so flushing with a timeout is an optional capability an output
    /// may add.
    /// </summary>
    public interface IFlushableHLSOutput
    {
        bool Flush(TimeSpan timeout);
    }


}
