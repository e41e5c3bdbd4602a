/*
 * Detects the host OS and process bitness once, in a static constructor, for choosing the native
 * library.
 */
using System;

namespace StereoToolWrapper
{
    public class PlatformDetails
    {
        public static CpuArchitecture CpuArchitecture { get; private set; }
        public static bool IsMac { get; private set; }
        public static bool IsWindows { get; private set; }

        static PlatformDetails()
        {
            // macOS is inferred from four root directories all existing. IsMac and IsWindows are
            // set independently of each other.
            if (System.IO.Directory.Exists("/Applications") && System.IO.Directory.Exists("/System") && System.IO.Directory.Exists("/Users") && System.IO.Directory.Exists("/Volumes"))
                IsMac = true;
            if (System.Environment.OSVersion.Platform == PlatformID.Win32NT || System.Environment.OSVersion.Platform == PlatformID.Win32Windows)
                IsWindows = true;
            // Pointer size reflects the running process, so a 32-bit process on a 64-bit OS
            // reports x86.
            if (IntPtr.Size == 4)
                CpuArchitecture = CpuArchitecture.x86;
            else if (IntPtr.Size == 8)
                CpuArchitecture = CpuArchitecture.x64;
            else
                CpuArchitecture = CpuArchitecture.Unknown;
        }
    }
}
