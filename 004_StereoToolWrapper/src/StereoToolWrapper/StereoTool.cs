/*
 * Owns one native processor instance created from a licence key and exposes its operations as
 * methods and properties. Most calls pass the stored context straight to an API delegate.
 * Configuration values travel as strings addressed by an index and subindex through SetParameter
 * and GetParameter, and several properties are fixed-index reads. The instance is deleted once in
 * Dispose(bool), whether called from Dispose or the finalizer, after which context is zero.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace StereoToolWrapper
{
    public class StereoTool : IDisposable
    {
        /// <summary>
        /// Only SavePreset, GetLatency and GetParameter take this lock; Process, SetParameter and
        /// the RDS calls do not.
        /// </summary>
        readonly object _stLock = new object();

        private string licence = "<>";
        private IntPtr context = IntPtr.Zero;

        public StereoTool(string licence)
        {
            // The parameter shadows the field, so the field keeps the trimmed text while the
            // bracket checks below change the untrimmed parameter. For example, " abc " stores
            // "abc" and passes "< abc >" to create. A null licence throws here.
            this.licence = licence.Trim();

            if (!licence.StartsWith("<")) licence = "<" + licence;
            if (!licence.EndsWith(">")) licence = licence + ">";

            context = API.stereoTool_Create(licence);
        }

        /// <summary>
        /// Both the finalizer and Dispose reach the same deletion, because the flag is not read.
        /// Dispose does not suppress finalization, but the zeroed context keeps the finalizer from
        /// deleting twice.
        /// </summary>
        ~StereoTool()
        {
            Dispose(true);
        }

        public void Dispose()
        {
            Dispose(false);
        }

        protected virtual void Dispose(bool final)
        {
            try
            {
                // Zeroing context after deletion makes later Dispose calls do nothing. Any
                // exception from the native delete is discarded.
                if (context != IntPtr.Zero)
                {
                    API.stereoTool_Delete(context);
                    context = IntPtr.Zero;
                }
            }
            catch (Exception ex) {

            }
        }

        public int Version
        {
            get
            {
                return API.stereoTool_GetSoftwareVersion();
            }
        }

        public int ApiVersion
        {
            get
            {
                return API.stereoTool_GetApiVersion();
            }
        }

        public bool LicenceFeaturesValid
        {
            get
            {
                return API.stereoTool_CheckLicenseValid(context);
            }
        }

        public string RegisteredTo
        {
            get
            {
                return GetParameter<string>(10534, 0);
            }
        }

        public string ProcessorCpuUsage
        {
            get
            {
                return GetParameter<string>(10665, 0);
            }
        }    

        public string WebPort
        {
            get
            {
                return GetParameter<string>(525, 0);
            }

        }

        /// <summary>
        /// This only checks the stored text, never the native library. The field never gets
        /// brackets added, so "&lt;&gt;" matches only if the caller passed exactly that.
        /// </summary>
        public bool LicenceValid
        {
            get
            {
                return (licence != "<>" && licence != "");
            }
        }

        public bool ProcessorActive
        {
            get
            {
                return !ProcessorBypass;
            }
        }



        /// <summary>
        /// Any value other than "0" counts as bypassed, including null from a failed read. An
        /// exception reads as not bypassed.
        /// </summary>
        public bool ProcessorBypass
        {
            get
            {
                try
                {                 
                    if (GetParameter<string>(237, 0) == "0")
                        return false;
                    else
                        return true;
                }
                catch (Exception ex)
                {
                    return false;
                }
            }
            set
            {
                string val;
                if (value)
                    val = "1";
                else
                    val = "0";

                // The write goes through SetParameter, so a failure returns silently and the
                // result is not checked.
                SetParameter(237, 0, val);
            }
        }

        public string GetBuiltInPresetName(int pos)
        {
            int level;
            bool isPreset;
            var sb = new StringBuilder(256);
            // The non-short-circuit & evaluates both sides. A name is returned only when the call
            // succeeds and the entry is flagged as a preset; otherwise the result is null.
            if (API.stereoTool_GetBuiltInPresetName(context, pos, out level, out isPreset, sb) & isPreset)
            {
                return sb.ToString();
            }

            return null;
        }

        public void Reload()
        {
            API.stereoTool_Reset(context, 10384);
        }

        public bool LoadPreset(string path, int loadtype)
        {
            return API.stereoTool_LoadPreset(context, path, loadtype);
        }

        public bool SavePreset(string path, int loadtype)
        {
            lock (_stLock)
            {
                return API.stereoTool_SavePreset(context, path, loadtype);
            }
        }

        public void SetRdsPs(string text, bool now)
        {
            API.stereoTool_SetRdsPs(context, text, now);
        }

        public void SetRdsRt(bool on, string text, bool now)
        {
            API.stereoTool_SetRdsRt(context, on, text, now);
        }

        public void SetRdsTa(bool tp, bool ta)
        {
            API.stereoTool_SetRdsTa(context, tp, ta);
        }

        public int GetLatency(int samplerate, bool feedSilence)
        {
            lock (_stLock)
            {
                return API.stereoTool_GetLatency2(context, samplerate, feedSilence);
            }
        }

        /// <summary>
        /// Any exception from the native call is swallowed and reported as false.
        /// </summary>
        public bool SetParameter(int index, int subindex, string value)
        {
            try
            {
                return API.stereoTool_SetStsValue(context, index, subindex, value);
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// The native string is converted to T, unwrapping Nullable, with Convert.ChangeType. For
        /// example, "8080" as int gives 8080 and "abc" as int gives 0. A failed lookup, null
        /// pointer or failed conversion returns default(T).
        /// </summary>
        public T GetParameter<T>(int index, int subindex)
        {
            IntPtr ptr;

            lock (_stLock)
            {
                if (!API.stereoTool_GetStsValue(context, index, subindex, out ptr) || ptr == IntPtr.Zero)
                    return default(T);

                var s = Marshal.PtrToStringAnsi(ptr);
                if (s == null)
                    return default(T);

                try
                {
                    Type t = typeof(T);
                    if (Nullable.GetUnderlyingType(t) != null)
                        t = Nullable.GetUnderlyingType(t);

                    return (T)Convert.ChangeType(s, t);
                }
                catch
                {
                    return default(T);
                }
            }
        }

        /// <summary>
        /// On .NET Framework, this attribute lets the catch below also intercept access violations
        /// raised inside native processing. Those errors are dropped, and the buffer keeps whatever
        /// state it reached.
        /// </summary>
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        public void Process(float[] output, int nSamples, int nChannels, int nSampleRate)
        {
            try
            {
                API.stereoTool_Process(context, output, nSamples, nChannels, nSampleRate);
            }
            catch (System.Exception ex)
            {
            }
        }
    }
}
