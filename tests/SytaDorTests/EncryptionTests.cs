/*
 * Checks the round trip through cEncryption: text is encrypted with three integer parts,
 * compressed, then turned back into a parsed hex file using the same parts, while a changed part
 * yields null.
 */
using SytaDor;
using Xunit;

public class EncryptionTests
{
    /// <summary>
    /// Intel HEX records: an extended linear address record setting the upper address to 0x0001,
    /// four data bytes at offset 0, then end-of-file, so data spans 0x10000 to 0x10003.
    /// </summary>
    private const string Hex = ":020000040001F9\r\n:04000000DEADBEEFC4\r\n:00000001FF";

    private static byte[] EncryptAndCompress(string text, int part1, int part2, int part3)
    {
        byte[] encrypted = null, compressed = null;
        Assert.True(cEncryption.GetEncryptedBytes(text, part1, part2, part3, ref encrypted));
        Assert.True(cEncryption.GetCompressedBytes(encrypted, ref compressed));
        return compressed;
    }

    [Fact]
    public void EncryptedCompressedDataGivesTheHexFileBack()
    {
        var data = EncryptAndCompress(Hex, 15, 6, 2026);

        var hexFile = cEncryption.GetHexfileFromEncryptedCompressedData(data, 15, 6, 2026);

        Assert.NotNull(hexFile);
        Assert.False(hexFile.FoundInvalidRecords);
        Assert.Equal(0x10000, hexFile.LowestAddress);
        Assert.Equal(0x10003, hexFile.HighestAddress);
    }

    [Fact]
    public void OtherPartsGiveNothing()
    {
        var data = EncryptAndCompress(Hex, 15, 6, 2026);

        // Only the first part differs, 16 instead of 15.
        Assert.Null(cEncryption.GetHexfileFromEncryptedCompressedData(data, 16, 6, 2026));
    }
}
