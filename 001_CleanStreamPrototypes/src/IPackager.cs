using System.Collections.Generic;

namespace CleanStreamPrototypes
{
    /// <summary>
    /// A packager that the Lua engine, the web UI and the TCP control steer by Id: play/stop and
    /// metadata keys such as CUE, SPLICE and TITLE.
    /// </summary>
    public interface IPackager
    {
        int Id { get; }
        string Name { get; }
        bool Enabled { get; set; }
        void Play();
        void Stop();
        void SetMetadata(string key, string value);
        void SetMetadata(Dictionary<string, string> metadata);
        /// <summary>
        /// An unknown key gives "".
        /// </summary>
        string GetMetadata(string key);
    }
}
