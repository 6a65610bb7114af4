// Stand-in for the Lz4Net library that cEncryption (SytaDor) calls, which no registry serves.
// It holds only the calls made there and hands the work on to the served package lz4net
// (LZ4Codec), whose wrapped blocks carry their own lengths.
using LZ4;

namespace Lz4Net
{
    public enum Lz4Mode
    {
        Fast,
        HighCompression
    }

    public static class Lz4
    {
        /// <summary>Compresses count bytes of input from offset into output; returns output's length.</summary>
        public static int Compress(byte[] input, int offset, int count, ref byte[] output, Lz4Mode mode)
        {
            output = mode == Lz4Mode.HighCompression
                ? LZ4Codec.WrapHC(input, offset, count)
                : LZ4Codec.Wrap(input, offset, count);
            return output.Length;
        }

        /// <summary>Decompresses a block made by Compress, read from offset; returns output's length.</summary>
        public static int Decompress(byte[] input, int offset, ref byte[] output)
        {
            output = LZ4Codec.Unwrap(input, offset);
            return output.Length;
        }
    }
}
