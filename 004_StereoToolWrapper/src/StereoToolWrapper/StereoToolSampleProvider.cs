/*
 * Inserts the native processor into an NAudio sample chain. Read pulls float samples from a
 * swappable source under a lock, processes them in place and copies them to the caller.
 * LoadStereoTool must run before use: it creates the processor, restores an autosaved preset file,
 * pushes web settings and starts a two-second poll. Each poll raises OnStereoToolChanged when
 * licence, bypass or CPU state differs and then saves the preset back to that same file.
 */
using NAudio.Wave;
using System.IO;
using System;
using System.Net;
using System.Net.Sockets;
using System.Timers;

namespace StereoToolWrapper
{
    public class StereoToolSampleProvider : ISampleProvider
    {
        /// <summary>
        /// Guards _source so that ChangeSource cannot swap it during a source Read.
        /// </summary>
        private readonly object _lock = new object();
        private ISampleProvider _source;
        private WaveFormat _wf;
        /// <summary>
        /// Null until LoadStereoTool runs and again after Dispose. Members that use it without a
        /// null check throw NullReferenceException in either state.
        /// </summary>
        public StereoTool stereotool;
        public string preset;
        private string webport = "8080";
        private string licence;
        private System.Timers.Timer pollTimer;
        /// <summary>
        /// These start as false, false and null, so the first poll raises the event if any current
        /// value differs, for example a non-null CPU string.
        /// </summary>
        private bool lastLicenceFeaturesValid;
        private bool lastProcessorBypass;
        private string lastProcessorCpu;
        public string presetPrefix;
        public bool webenable = false;
        public string whitelist = "127.0.0.1/32";
        public event EventHandler<StereoToolChangeEventArgs> OnStereoToolChanged;

        private static readonly Random _rand = new Random();

        public bool ProcessorBypassed
        {
            get
            {
                try
                {
                    if (stereotool != null)
                    {
                        if (stereotool.ProcessorBypass)
                            return true;
                        else
                            return false;
                    }
                    else return false;
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine(ex.Message);
                    return false;
                }
            }
            // Unlike the getter, the setter does not check for null.
            set
            {
                if (value == false)
                {                    
                    stereotool.ProcessorBypass = false;                    
                }
                else if(value == true) {

                   
                    stereotool.ProcessorBypass = true;
                }
            }
        }

        public string ProcessorCpuUsage
        {
            get
            {
                try
                {
                    if (stereotool != null)
                    {
                        return stereotool.ProcessorCpuUsage;

                    }
                    else return "unknown";
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine(ex.Message);
                    return "unknown";
                }

            }


        }

        /// <summary>
        /// Once loaded, the getter returns the native value. The setter changes only the local
        /// field, which is sent to the native side at the next LoadStereoTool.
        /// </summary>
        public string WebPort
        {
            get
            {
                try
                {
                    if (stereotool != null)
                    {
                        return stereotool.WebPort;

                    }
                    else return webport;
                }
                catch (System.Exception ex)
                {
                    Console.WriteLine(ex.Message);
                    return "8080";
                }

            }
            set
            {
                webport = value;

            }


        }

        public void ChangeSource(ISampleProvider newSource)
        {
            lock (_lock)
            {
                this._source = newSource;
            }
        }

        public void ChangeSource(IWaveProvider newSource)
        {
            lock (_lock)
            {
                this._source = newSource.ToSampleProvider();
            }
        }

        /// <summary>
        /// Elapsed fires on a thread-pool thread every 2000 ms, because AutoReset repeats it.
        /// </summary>
        void InitializeTimer()
        {
            pollTimer = new System.Timers.Timer(2000); // 2-second polling interval
            pollTimer.Elapsed += CheckStereoToolStatus;
            pollTimer.AutoReset = true;
            pollTimer.Enabled = true;
        }

        public void Reload()
        {
            stereotool.Reload();
        }

        public void SetRdsPs(string text, bool now)
        {
            stereotool.SetRdsPs(text, now);
        }

        public void SetRdsRt(bool on, string text, bool now)
        {
            stereotool.SetRdsRt(on, text, now);
        }

        public void SetRdsTa(bool tp, bool ta)
        {
            stereotool.SetRdsTa(tp, ta);
        }

        public int GetLatency(int samplerate, bool feedSilence)
        {
            return stereotool.GetLatency(samplerate, feedSilence);
        }

        public string PresetSelected
        {
            get
            {
                return preset;
            }
            set
            {
                preset = value;
                // The native load result is ignored, so preset keeps the new name even if loading
                // fails.
                stereotool.LoadPreset(value, 10384);               
            }
        }

        public bool SavePreset(string filename)
        {
            // This uses the same loadtype as the autosave, 10386.
            return stereotool.SavePreset(filename, 10386);
        }

        public StereoToolSampleProvider(WaveFormat wf, IWaveProvider source, string stereotoollicence )
        {
            this._wf = wf;
            this._source = source.ToSampleProvider();
            licence = stereotoollicence;
        }

        public StereoToolSampleProvider(WaveFormat wf, ISampleProvider source, string stereotoollicence)
        {
            this._wf = wf;
            this._source = source;
            licence = stereotoollicence;
        }

        ~StereoToolSampleProvider()
        {
            Dispose(true);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Stops and disposes the timer, then deletes the native instance and clears the field, so
        /// the null-checked getters fall back to their defaults.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                pollTimer?.Stop();
                pollTimer?.Dispose();

                stereotool?.Dispose();
                stereotool = null;
            }
        }

        public void LoadStereoTool()
        {
            stereotool = new StereoTool(licence);

            // presetPrefix "A" gives PresetEncoder_A.sts in the base directory, and a null prefix
            // gives PresetEncoder_.sts. The poll saves to the same path, so settings persist
            // across restarts.
            string filePath = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, $"PresetEncoder_{presetPrefix}.sts");

            // Check if the file exists
            if (File.Exists(filePath))
            {
                stereotool.LoadPreset(filePath, 10386);

            }
            else
            {
                Console.WriteLine("The file does not exist.");
            }

            // The web port, whitelist and enable flag ("1" or "0") are written as strings. Their
            // results are not checked.
            stereotool.SetParameter(525, 0, webport);
            stereotool.SetParameter(4121, 0, whitelist);
            stereotool.SetParameter(524, 0, (webenable) ? "1" : "0");

            // Read as int, a port that cannot be parsed prints 0.
            Console.WriteLine(stereotool.GetParameter<int>(525, 0));
            Console.WriteLine(stereotool.GetParameter<string>(4121, 0));

            InitializeTimer();
        }

        void CheckStereoToolStatus(object sender, ElapsedEventArgs e)
        {
            // The three values are read separately, so each can come from a slightly different
            // moment.
            bool licenceFeaturesValid = stereotool.LicenceFeaturesValid;
            bool processorBypass = stereotool.ProcessorBypass;
            string processorCpu = stereotool.ProcessorCpuUsage;

            if (licenceFeaturesValid != lastLicenceFeaturesValid ||
                processorBypass != lastProcessorBypass ||
                processorCpu != lastProcessorCpu)
            {
                OnStereoToolChanged?.Invoke(this,
                    new StereoToolChangeEventArgs
                    {
                        LicenceFeaturesValid = licenceFeaturesValid,
                        ProcessorBypass = processorBypass,
                        ProcessorCPU = processorCpu
                    });

                // Update last known state
                lastLicenceFeaturesValid = licenceFeaturesValid;
                lastProcessorBypass = processorBypass;
                lastProcessorCpu = processorCpu;
            }

            // The preset is saved on every tick, whether or not anything changed.
            string filePath = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, $"PresetEncoder_{presetPrefix}.sts");

            stereotool.SavePreset(filePath, 10386);
        }

        static bool IsPortAvailable(int port)
        {
            try
            {
                // The check binds only the loopback address, and the port can be taken again
                // between this check and its use.
                TcpListener listener = new TcpListener(IPAddress.Loopback, port);
                listener.Start();
                listener.Stop();
                return true;
            }
            catch (SocketException)
            {
                return false;
            }
        }

        public static int GetRandomAvailablePort(int minPort = 49152, int maxPort = 65535)
        {
            for (int i = 0; i < 50; i++) // try up to 50 times
            {
                // The upper bound of Random.Next is exclusive, so the defaults yield 49152 to
                // 65534 and maxPort itself is never picked.
                int port = _rand.Next(minPort, maxPort);
                if (IsPortAvailable(port))
                    return port;
            }

            throw new Exception("No available port found in range.");
        }

        public WaveFormat WaveFormat
        {
            get { return _wf; }
        }

        public int Read(float[] buffer, int offset, int count)
        {
            // A new array is allocated on each call, and only its first count floats are filled.
            float[] buf = new float[count * 4];
            int read;
            lock (_lock)
            {
                read = _source.Read(buf, 0, count);           
            }
            if (read > 0)
            {
                // The native call takes frames per channel: stereo with read 1024 passes 512. Any
                // remainder sample from an odd read is copied out unprocessed.
                this.stereotool.Process(buf, (read / _wf.Channels), _wf.Channels, _wf.SampleRate);
            }
            // BlockCopy counts bytes, so with 4-byte floats this copies read samples to buffer
            // starting at index offset.
            Buffer.BlockCopy(buf, 0, buffer, offset * 4, read * 4);
            return read;
        }
    }
}
