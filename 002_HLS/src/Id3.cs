/*
 * Enumerates change kinds and ID3 tag flag bits; every header, status and format flag value is a
 * single-bit mask, so each can be tested with bitwise AND against a flag byte.
 */
namespace HLS
{
    public enum ChangeType
    {
        Added,
        Removed,
        Updated
    }

    public enum ID3HeaderFlags
    {
        Unsynchronication = 0x80,
        Extended = 0x40,
        Experimental = 0x20,
        Footer = 0x10
    }

    public enum ID3StatusFlags
    {
        TagAlter = 0x40,
        FileAlter = 0x20,
        ReadOnly = 0x10
    }

    public enum ID3FormatFlags
    {
        Group = 0x40,
        Compression = 0x08,
        Encryption = 0x04,
        Unsynchronisation = 0x02,
        DataLength = 0x01
    }

}
