/*
 * Binds the native processing library's exported functions to static delegates the first time the
 * class is used. The static constructor picks a library file from the platform and the process
 * pointer size and loads it through LibraryLoader. It then walks the static non-public fields by
 * reflection, resolves an export with each field's exact name, and wraps it in the field's
 * delegate type. StereoTool calls these fields directly, so if the library never loads, the fields
 * stay null.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.IO;

namespace StereoToolWrapper
{
    class API
    {
        /// <summary>
        /// Every delegate uses the C calling convention. Strings marshal as ANSI and bool as a
        /// 4-byte Win32 BOOL, which are the delegate defaults when no MarshalAs is given.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool stereoTool_CheckLicenseValid_delegate(IntPtr context);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int stereoTool_Delete_delegate(IntPtr context);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate IntPtr stereoTool_Create_delegate(string key);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int stereoTool_GetApiVersion_delegate();
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int stereoTool_GetNofOutputs_delegate(IntPtr context);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int stereoTool_GetSoftwareVersion_delegate();
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool stereoTool_LoadPreset_delegate(IntPtr context, string preset, int loadtype);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool stereoTool_SavePreset_delegate(IntPtr context, string preset, int loadtype);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate void stereoTool_Reset_delegate(IntPtr context, int loadtype);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int stereoTool_SetRdsPs_delegate(IntPtr context, string text, bool now);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int stereoTool_SetRdsRt_delegate(IntPtr context, bool on, string texts, bool now);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int stereoTool_SetRdsTa_delegate(IntPtr context, bool tp, bool ta);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool stereoTool_SetStsValue_delegate(IntPtr context, int index, int subindex, string value);
        /// <summary>
        /// The value comes back as a pointer to a native string, which StereoTool.GetParameter
        /// reads with PtrToStringAnsi and does not free.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool stereoTool_GetStsValue_delegate(IntPtr context, int index, int subindex, out IntPtr value);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int stereoTool_GetLatency2_delegate(IntPtr context, int sampleRate, bool feedSilence);
        /// <summary>
        /// [In, Out] makes the samples written by the native code visible in the caller's array, so
        /// processing happens in place.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate void stereoTool_Process_delegate(IntPtr context, [In, Out] float[] buf, int nSamples, int nChannels, int nSampleRate);
        /// <summary>
        /// The native side writes the name into the StringBuilder, and the caller chooses its
        /// capacity.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool stereoTool_GetBuiltInPresetName_delegate(IntPtr st_instance, int pos, out int level, out bool is_preset, StringBuilder name);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool stereoTool_SetBuiltInPreset_delegate(IntPtr st_instance, int pos);


        /// <summary>
        /// Each field name must equal an exported symbol exactly, because the static constructor
        /// resolves symbols by field name.
        /// </summary>
        internal static stereoTool_Create_delegate stereoTool_Create;
        internal static stereoTool_Delete_delegate stereoTool_Delete;
        internal static stereoTool_GetSoftwareVersion_delegate stereoTool_GetSoftwareVersion;
        internal static stereoTool_GetApiVersion_delegate stereoTool_GetApiVersion;
        internal static stereoTool_CheckLicenseValid_delegate stereoTool_CheckLicenseValid;
        internal static stereoTool_GetNofOutputs_delegate stereoTool_GetNofOutputs;
        internal static stereoTool_LoadPreset_delegate stereoTool_LoadPreset;
        internal static stereoTool_SavePreset_delegate stereoTool_SavePreset;
        internal static stereoTool_Reset_delegate stereoTool_Reset;
        internal static stereoTool_SetRdsPs_delegate stereoTool_SetRdsPs;
        internal static stereoTool_SetRdsRt_delegate stereoTool_SetRdsRt;
        internal static stereoTool_SetRdsTa_delegate stereoTool_SetRdsTa;
        internal static stereoTool_SetStsValue_delegate stereoTool_SetStsValue;
        internal static stereoTool_GetStsValue_delegate stereoTool_GetStsValue;
        internal static stereoTool_GetLatency2_delegate stereoTool_GetLatency2;
        internal static stereoTool_Process_delegate stereoTool_Process;
        internal static stereoTool_GetBuiltInPresetName_delegate stereoTool_GetBuiltInPresetName;
        internal static stereoTool_SetBuiltInPreset_delegate stereoTool_SetBuiltInPreset;

        static API()
        {
            IntPtr image = IntPtr.Zero;
            // On a Mac no library is loaded, so image stays zero and every delegate field stays
            // null.
            if (!PlatformDetails.IsMac)
            {
                if (PlatformDetails.IsWindows)
                {
                    // The process bitness, not the OS bitness, chooses the DLL, so a 32-bit
                    // process on 64-bit Windows loads the x86 build. An Unknown architecture loads
                    // nothing.
                    if (PlatformDetails.CpuArchitecture == CpuArchitecture.x86)
                        image = LibraryLoader.Load(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, @"stereotool\x86\libStereoTool_32.dll"));
                    else if (PlatformDetails.CpuArchitecture == CpuArchitecture.x64)
                        image = LibraryLoader.Load(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, @"stereotool\x64\libStereoTool_64.dll"));
                }
                else
                {
                    // The bare name lets dlopen search the system library path first. The copy
                    // under the application's stereotool/x64 folder is tried only if that fails.
                    image = LibraryLoader.Load("libStereoTool_intel64.so");
                    if (image.Equals(IntPtr.Zero))
                        image = LibraryLoader.Load(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "stereotool", "x64", "libStereoTool_intel64.so"));
                }
            }

            // If loading failed, the fields stay null, and the first call through one throws
            // NullReferenceException there rather than here.
            if (image != IntPtr.Zero)
            {
                // Internal static fields count as NonPublic, so this returns every delegate field;
                // any other static non-public field would also be looked up as a symbol.
                var fields = typeof(API).GetFields(BindingFlags.Static | BindingFlags.NonPublic);
                foreach (var field in fields)
                {
                    var name = field.Name;
                    var type = field.FieldType;
                    var symbol = LibraryLoader.ResolveSymbol(image, name);
                    if (symbol == IntPtr.Zero)
                    {
                        // This exception escapes the static constructor, so every later access to
                        // API throws TypeInitializationException.
                        throw new Exception(string.Format("Could not resolve symbol \"{0}\"", name));
                    }
                    field.SetValue(null, Marshal.GetDelegateForFunctionPointer(symbol, type));
                }
            }
        }
    }
}
