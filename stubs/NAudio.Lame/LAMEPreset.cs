// Stand-in for NAudio.Lame's LAMEPreset: the preset that 006 passes to LameDLLWrap.LibMp3Lame,
// whose SetPreset hands it on to lame_set_preset of Debian's libmp3lame0. Values are LAME's
// preset_mode numbers.
namespace NAudio.Lame
{
    public enum LAMEPreset
    {
        /// <summary>VBR at quality 9, LAME's smallest.</summary>
        V9 = 410,
    }
}
