// Stand-in for NAudio.Lame's LameMP3FileWriter. 006 only names the type (PlayerLameClass and
// EncoderLameClass hold one) and calls none of its members; the MP3 encoding it does goes
// through LameDLLWrap.LibMp3Lame, i.e. Debian's libmp3lame0.
namespace NAudio.Lame
{
    public class LameMP3FileWriter
    {
    }
}
