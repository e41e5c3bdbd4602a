/*
 * Lists the processor architectures this code can tell apart.
 */
namespace StereoToolWrapper {
    public enum CpuArchitecture {
        /// <summary>
        /// Being first, x86 is the enum's default value.
        /// </summary>
        x86,
        x64,
        Unknown
    }
}
