/*
 * Loads a native library and looks up exported functions, using kernel32 on Windows and libdl
 * elsewhere. Both methods return IntPtr.Zero on failure rather than throwing.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;

namespace StereoToolWrapper
{
    class LibraryLoader
    {
        [DllImport("kernel32", EntryPoint = "LoadLibrary", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        static extern IntPtr LoadLibrary(string lpFileName);

        [DllImport("kernel32", EntryPoint = "GetProcAddress", ExactSpelling = true, SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        static extern IntPtr GetProcAddress(IntPtr hModule, string procName);

        /// <summary>
        /// The libdl imports are bound only when first called, so on Windows they are never
        /// resolved.
        /// </summary>
        [DllImport("libdl.so.2", EntryPoint = "dlopen", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        static extern IntPtr dlopen(string filename, int flags);

        [DllImport("libdl.so.2", EntryPoint = "dlsym", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        static extern IntPtr dlsym(IntPtr handle, string symbol);

        internal static IntPtr Load(string fileName)
        {
            // 0x0001 is RTLD_LAZY, so function symbols are bound when first called rather than at
            // load time.
            return (!PlatformDetails.IsWindows) ? dlopen(fileName, 0x0001) : LoadLibrary(fileName);
        }

        internal static IntPtr ResolveSymbol(IntPtr image, string symbol)
        {
            return (!PlatformDetails.IsWindows) ? dlsym(image, symbol) : GetProcAddress(image, symbol);
        }
    }
}
