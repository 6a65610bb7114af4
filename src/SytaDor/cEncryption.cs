/*
 * Derives a 16-byte AES IV and a 32-byte AES key from three integers by packing masked copies of
 * them among fixed bit patterns into 64-bit blocks, then splitting those blocks into bytes, most
 * significant first. The string encrypt and decrypt methods check those lengths and run AES over
 * ASCII bytes. The date-based overload feeds in the day, month and year as the three integers.
 * Ciphertext can be LZ4-compressed, and GetHexfileFromEncryptedCompressedData reverses the chain:
 * it decompresses, decrypts, builds a cHexFile from the text, then logs MD5 hashes of each stage.
 * Most steps catch their own exceptions and report failure by returning false or null.
 */
using SyvoTro;
using Lz4Net;
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace SytaDor
{
  public class cEncryption
  {
    /// <summary>
    /// Each CST_MaskN equals 2 to the power N minus 1, so only the low N bits are set. CST_Mask5,
    /// CST_Mask4 and CST_Mask14 keep the three parts inside their fields in GetIV and GetKey.
    /// </summary>
    private const int CST_Mask4 = 15;

    private const int CST_Mask5 = 31;

    private const int CST_Mask6 = 63;

    private const int CST_Mask7 = 127;

    private const int CST_Mask10 = 1023;

    private const int CST_Mask12 = 4095;

    private const int CST_Mask13 = 8191;

    private const int CST_Mask14 = 16383;

    private const int CST_Mask16 = 65535;

    /// <summary>
    /// Fixed values that are ORed into the lowest bits of the IV and key blocks. Each is below 2 to
    /// the power of the number in its name, so it stays within that many low bits.
    /// </summary>
    private const int CST_Val13_I1 = 2352;

    private const int CST_Val4_I1 = 1;

    private const int CST_Val10_I1 = 944;

    private const int CST_Val14_I1 = 11155;

    private const int CST_Val13_I2 = 3253;

    private const int CST_Val4_I2 = 6;

    private const int CST_Val10_I2 = 619;

    private const int CST_Val14_I2 = 13981;

    private const int CST_Val16_K1 = 3;

    private const int CST_Val7_K1 = 120;

    private const int CST_Val6_K1 = 10;

    private const int CST_Val12_K1 = 2300;

    private const int CST_Val16_K2 = 47595;

    private const int CST_Val7_K2 = 0;

    private const int CST_Val6_K2 = 9;

    private const int CST_Val12_K2 = 3101;

    private const int CST_Val16_K3 = 8646;

    private const int CST_Val7_K3 = 72;

    private const int CST_Val6_K3 = 13;

    private const int CST_Val12_K3 = 569;

    private const int CST_Val16_K4 = 7039;

    private const int CST_Val7_K4 = 36;

    private const int CST_Val6_K4 = 29;

    private const int CST_Val12_K4 = 3259;

    /// <summary>
    /// GetMask and GetRandom clamp bit counts to these bounds; capping at 31 keeps 2^31 − 1 within
    /// int range.
    /// </summary>
    private const int CST_MinTotalBits = 1;

    private const int CST_MaxTotalBits = 31;

    /// <summary>
    /// Created once and shared by every GetRandom call.
    /// </summary>
    private static Random RandomGen = new Random();

    /// <summary>
    /// Returns 2^NumBits − 1 after clamping NumBits to 1..31. For example, 5 gives 31, zero or a
    /// negative count gives 1, and 40 gives int.MaxValue.
    /// </summary>
    public static int GetMask(int NumBits)
    {
      NumBits = Math.Max(Math.Min(NumBits, CST_MaxTotalBits), CST_MinTotalBits);
      return Convert.ToInt32(Math.Round(Math.Pow(2.0, NumBits) - 1.0));
    }

    /// <summary>
    /// Returns a value from 0 up to, but not including, GetMask(NumBits), because Random.Next
    /// excludes its upper bound; 4 bits gives 0 to 14.
    /// </summary>
    public static int GetRandom(int NumBits)
    {
      NumBits = Math.Max(Math.Min(NumBits, CST_MaxTotalBits), CST_MinTotalBits);
      return RandomGen.Next(GetMask(NumBits));
    }

    /// <summary>
    /// Returns null when the ref overload fails.
    /// </summary>
    public static byte[] GetIV(int Part1, int Part2, int Part3)
    {
      byte[] IV = default;
      GetIV(Part1, Part2, Part3, ref IV);
      return IV;
    }

    /// <summary>
    /// Builds two 64-bit blocks from the parts, which gives the 16 bytes the AES methods demand for
    /// an IV. Returns false if any step throws.
    /// </summary>
    public static bool GetIV(int Part1, int Part2, int Part3, ref byte[] IV)
    {
      bool ret = false;

      try
      {
        ulong[] IVblock = new ulong[2];
        // Block 0 ORs fixed patterns with Part1 in 5 bits at bit 46, Part2 in 4 bits at bit 38 and
        // Part3 in 14 bits at bit 14. Masking first stops a large or negative part from spilling
        // beyond its field.
        ulong[] maskedValues = new ulong[] {
                    5296233161787703296L,
                    ((ulong)(Part1 & CST_Mask5)) << 46,
                    4398046511104L,
                    ((ulong)(Part2 & CST_Mask4)) << 38,
                    253403070464L,
                    ((ulong)(Part3 & CST_Mask14)) << 14,
                    CST_Val14_I1
                };
        IVblock[0] = (maskedValues[0] | maskedValues[1] | maskedValues[2] | maskedValues[3] | maskedValues[4] | maskedValues[5] | maskedValues[6]);
        // The parts are remapped only after block 0 has used the originals. Math.Round rounds
        // halves to even, so Part1 = 1 gives 16.5 → 16 and Part1 = 2 gives 17.5 → 18. The
        // parameters are copies, so the caller's values are untouched.
        Part1 = Convert.ToInt32(Math.Round((Part1 + 15.5d) % 32.0d));
        Part2 = Convert.ToInt32(Math.Round((Part2 + 7.5d) % 16.0d));
        Part3 = Convert.ToInt32(Math.Round((Part3 + 8191.5d) % 16384.0d));
        // Block 1 places the remapped Part3 at bit 36, Part1 at bit 18 and Part2 at bit 10 among
        // other fixed patterns.
        maskedValues = new ulong[] {
                    15741206597566726144UL,
                    ((ulong)(Part3 & CST_Mask14)) << 36,
                    27288141824L,
                    ((ulong)(Part1 & CST_Mask5)) << 18,
                    98304L,
                    ((ulong)(Part2 & CST_Mask4)) << 10,
                    CST_Val10_I2
                };
        IVblock[1] = (maskedValues[0] | maskedValues[1] | maskedValues[2] | maskedValues[3] | maskedValues[4] | maskedValues[5] | maskedValues[6]);
        ret = GetByteArrayFrom64bitBlocks(IVblock, ref IV);
      }
      catch (Exception)
      {
      }

      return ret;
    }

    public static byte[] GetKey(int Part1, int Part2, int Part3)
    {
      byte[] Key = default;
      GetKey(Part1, Part2, Part3, ref Key);
      return Key;
    }

    /// <summary>
    /// Uses the same scheme as GetIV but with four blocks, giving the 32 bytes an AES-256 key
    /// needs. Each block after the first uses parts remapped again from the previous block's
    /// values.
    /// </summary>
    public static bool GetKey(int Part1, int Part2, int Part3, ref byte[] Key)
    {
      bool ret = false;

      try
      {
        ulong[] Keyblock = new ulong[4];
        ulong[] maskedValues = new ulong[] {
                    3377699720527872L,
                    ((ulong)(Part1 & CST_Mask5)) << 45,
                    32985348833280L,
                    ((ulong)(Part2 & CST_Mask4)) << 34,
                    2684354560L,
                    ((ulong)(Part3 & CST_Mask14)) << 14,
                    CST_Val12_K1
                };
        Keyblock[0] = (maskedValues[0] | maskedValues[1] | maskedValues[2] | maskedValues[3] | maskedValues[4] | maskedValues[5] | maskedValues[6]);
        // Each remap adds an offset ending in .75 before rounding. For example, Part2 = 3 gives (3
        // + 3.75) % 16 = 6.75 → 7, and that 7 feeds the next remap, giving 10.75 → 11.
        Part1 = Convert.ToInt32(Math.Round((Part1 + 7.75d) % 32.0d));
        Part2 = Convert.ToInt32(Math.Round((Part2 + 3.75d) % 16.0d));
        Part3 = Convert.ToInt32(Math.Round((Part3 + 4095.75d) % 16384.0d));
        // The field order changes per block: here Part3 sits at bit 6, Part1 at bit 47 and Part2
        // at bit 27.
        maskedValues = new ulong[] {
                    13965662444475908096UL,
                    ((ulong)(Part3 & CST_Mask14)) << 6,
                    102209484226560L,
                    ((ulong)(Part1 & CST_Mask5)) << 47,
                    0L,
                    ((ulong)(Part2 & CST_Mask4)) << 27,
                    CST_Val6_K2
                };
        Keyblock[1] = (maskedValues[0] | maskedValues[1] | maskedValues[2] | maskedValues[3] | maskedValues[4] | maskedValues[5] | maskedValues[6]);
        Part1 = Convert.ToInt32(Math.Round((Part1 + 7.75d) % 32.0d));
        Part2 = Convert.ToInt32(Math.Round((Part2 + 3.75d) % 16.0d));
        Part3 = Convert.ToInt32(Math.Round((Part3 + 4095.75d) % 16384.0d));
        // Block 2 puts Part2 at bit 42, Part3 at bit 16 and Part1 at bit 52.
        maskedValues = new ulong[] {
                    10376293541461622784UL,
                    ((ulong)(Part2 & CST_Mask4)) << 42,
                    914793674309632L,
                    ((ulong)(Part3 & CST_Mask14)) << 16,
                    610959097856L,
                    ((ulong)(Part1 & CST_Mask5)) << 52,
                    CST_Val16_K3
                };
        Keyblock[2] = (maskedValues[0] | maskedValues[1] | maskedValues[2] | maskedValues[3] | maskedValues[4] | maskedValues[5] | maskedValues[6]);
        Part1 = Convert.ToInt32(Math.Round((Part1 + 7.75d) % 32.0d));
        Part2 = Convert.ToInt32(Math.Round((Part2 + 3.75d) % 16.0d));
        Part3 = Convert.ToInt32(Math.Round((Part3 + 4095.75d) % 16384.0d));
        // Block 3 puts Part3 at bit 7, Part2 at bit 37 and Part1 at bit 53.
        maskedValues = new ulong[] {
                    8358680908399640576UL,
                    ((ulong)(Part3 & CST_Mask14)) << 7,
                    1834653898200055808L,
                    ((ulong)(Part2 & CST_Mask4)) << 37,
                    14761852928L,
                    ((ulong)(Part1 & CST_Mask5)) << 53,
                    CST_Val7_K4
                };
        Keyblock[3] = (maskedValues[0] | maskedValues[1] | maskedValues[2] | maskedValues[3] | maskedValues[4] | maskedValues[5] | maskedValues[6]);
        ret = GetByteArrayFrom64bitBlocks(Keyblock, ref Key);
      }
      catch (Exception)
      {
      }

      return ret;
    }

    /// <summary>
    /// Reverses GetByteArrayFrom64bitBlocks: every 8 bytes become one ulong with the first byte
    /// most significant, so 16 bytes give 2 blocks. Any exception, such as one from a null array,
    /// yields false.
    /// </summary>
    public static bool Get64bitBlocksFromByteArray(byte[] Array, ref ulong[] Output)
    {
      bool ret = false;

      try
      {
        int BlockCount = Convert.ToInt32(Math.Round(Array.Length / 8.0d));
        Output = new ulong[BlockCount];
        if (Output.Length != BlockCount)
        {
          return ret;
        }

        int TargetBlock = 0;

        for (var BytePointer = Array.GetLowerBound(0); BytePointer <= Array.GetUpperBound(0); BytePointer += 8)
        {
          Output[TargetBlock] = 0UL;
          int SourceByte = 0;
          do
          {
            // The weight 256^(7 − SourceByte) puts byte 0 in the top 8 bits. Powers of 256 up to
            // 256^7 are exact in a double, so the conversion loses nothing.
            ulong ByteWeight = Convert.ToUInt64(Math.Round(Math.Pow(256.0d, 7 - SourceByte)));
            Output[TargetBlock] = Output[TargetBlock] + Array[BytePointer + SourceByte] * ByteWeight;
            SourceByte++;
          }
          while (SourceByte <= 7);
          TargetBlock++;
        }

        ret = true;
      }
      catch (Exception)
      {
      }

      return ret;
    }

    /// <summary>
    /// Splits each ulong into 8 bytes, most significant first, so the block 0x0102030405060708
    /// becomes bytes 1 through 8. N blocks give 8N bytes.
    /// </summary>
    public static bool GetByteArrayFrom64bitBlocks(ulong[] Array, ref byte[] Output)
    {
      bool ret = false;

      try
      {
        int BlockCount = checked(Array.Length * 8);
        Output = new byte[BlockCount];
        if (Output.Length != BlockCount)
        {
          return ret;
        }

        int TargetIndex = 0;

        for (var i = Array.GetLowerBound(0); i <= Array.GetUpperBound(0); i++)
        {
          var block = Array[i];
          for (int TargetByte = 0; TargetByte <= 7; TargetByte++)
          {
            // ByteMask selects the byte at position TargetByte counted from the top, and the right
            // shift by 8 × (7 − TargetByte) moves it into the low byte. The value 255 × 256^k is
            // exact in a double.
            ulong ByteMask = Convert.ToUInt64(Math.Round(255.0d * Math.Pow(256.0d, 7 - TargetByte)));
            int shift = 8 * (7 - TargetByte);
            var NewByte = checked((byte)((block & ByteMask) >> shift));
            // Taking the remainder by ByteMask subtracts only multiples of 256^(7 − TargetByte),
            // so the lower bytes read by later iterations are left unchanged.
            block %= ByteMask;
            Output[TargetIndex + TargetByte] = NewByte;
          }

          TargetIndex += 8;
        }

        ret = true;
      }
      catch (Exception)
      {
      }

      return ret;
    }

    /// <summary>
    /// Encrypts the ASCII bytes of DataIn with AES, using the CBC mode and PKCS7 padding that
    /// Aes.Create sets by default. Characters outside ASCII become '?'. An IV that is not 16 bytes
    /// or a key that is not 32 bytes is rejected, and a null IV or key throws here, so the call
    /// returns false.
    /// </summary>
    public static bool GetEncryptedBytesFromString(string DataIn, byte[] IV, byte[] Key, ref byte[] DataOut)
    {
      bool ret = false;

      try
      {
        if (IV.Length != 16 || Key.Length != 32)
        {
          return ret;
        }

        Aes algorithm = Aes.Create();
        algorithm.IV = IV;
        algorithm.Key = Key;
        ICryptoTransform encryptor = algorithm.CreateEncryptor();
        var byteArray = Encoding.ASCII.GetBytes(DataIn);
        DataOut = encryptor.TransformFinalBlock(byteArray, 0, byteArray.Length);
        encryptor.Dispose();
        algorithm.Dispose();
        ret = true;
      }
      catch (Exception)
      {
      }

      return ret;
    }

    /// <summary>
    /// Mirrors GetEncryptedBytesFromString with the same length checks. A wrong IV or key usually
    /// surfaces as a padding CryptographicException, which is printed to the console and gives
    /// false.
    /// </summary>
    public static bool GetDecryptedStringFromBytes(byte[] DataIn, byte[] IV, byte[] Key, ref string DataOut)
    {
      bool ret = false;

      try
      {
        if (IV.Length != 16 || Key.Length != 32)
        {
          return ret;
        }

        Aes algorithm = Aes.Create();
        algorithm.IV = IV;
        algorithm.Key = Key;
        ICryptoTransform transform = algorithm.CreateDecryptor();
        var byteArray = transform.TransformFinalBlock(DataIn, 0, DataIn.Length);
        DataOut = Encoding.ASCII.GetString(byteArray);
        transform.Dispose();
        algorithm.Dispose();
        ret = true;
      }
      catch (Exception ex)
      {
        Console.WriteLine(string.Format("ERR [GDSFB] :: {0}{1}{0}{2}{0}<>{0}", "\r\n", ex.Message, ret));
      }

      return ret;
    }

    /// <summary>
    /// Uses the current local day, month and year as the three parts, so decrypting needs those
    /// same three numbers. Days 1–31, months 1–12 and years below 16384 fit the 5-, 4- and 14-bit
    /// fields without loss.
    /// </summary>
    public static bool GetEncryptedBytes(string DataIn, ref byte[] DataOut)
    {
      bool ret = false;

      try
      {
        DateTime Today = DateTime.Now;
        ret = GetEncryptedBytes(DataIn, Today.Day, Today.Month, Today.Year, ref DataOut);
      }
      catch (Exception)
      {
      }

      return ret;
    }

    /// <summary>
    /// Derives both the IV and the key from the same three parts. If either derivation returns
    /// null, the length check throws and the call returns false.
    /// </summary>
    public static bool GetEncryptedBytes(string DataIn, int Part1, int Part2, int Part3, ref byte[] DataOut)
    {
      bool ret = false;

      try
      {
        ret = GetEncryptedBytesFromString(DataIn, GetIV(Part1, Part2, Part3), GetKey(Part1, Part2, Part3), ref DataOut);
      }
      catch (Exception)
      {
      }

      return ret;
    }

    /// <summary>
    /// The parts must equal the ones used to encrypt, or decryption fails and false is returned.
    /// </summary>
    public static bool GetDecryptedString(byte[] DataIn, int Part1, int Part2, int Part3, ref string DataOut)
    {
      bool ret = false;

      try
      {
        ret = GetDecryptedStringFromBytes(DataIn, GetIV(Part1, Part2, Part3), GetKey(Part1, Part2, Part3), ref DataOut);
      }
      catch (Exception ex)
      {
        Console.WriteLine(string.Format("ERR [GDS] :: {0}{1}{0}{2}{0}<>{0}", "\r\n", ex.Message, ret));
      }

      return ret;
    }

    /// <summary>
    /// Compresses the whole of DataIn with LZ4 in high-compression mode. On an exception it prints
    /// the message and gives false.
    /// </summary>
    public static bool GetCompressedBytes(byte[] DataIn, ref byte[] DataOut)
    {
      bool ret = false;
      int Olength = default;
      try
      {
        Olength = Lz4.Compress(DataIn, 0, DataIn.Length, ref DataOut, Lz4Mode.HighCompression);
        ret = true;
      }
      catch (Exception ex)
      {
        Console.WriteLine(string.Format("ERR [GCB] :: {0}{1}{0}{2}{0}{3}{0}<>{0}", "\r\n", ex.Message, Olength, ret));
      }

      return ret;
    }

    /// <summary>
    /// Reverses GetCompressedBytes, reading DataIn from offset 0.
    /// </summary>
    public static bool GetDecompressedBytes(byte[] DataIn, ref byte[] DataOut)
    {
      bool ret = false;
      int Olength = default;
      try
      {
        Olength = Lz4.Decompress(DataIn, 0, ref DataOut);
        ret = true;
      }
      catch (Exception ex)
      {
        Console.WriteLine(string.Format("ERR [GDB] :: {0}{1}{0}{2}{0}{3}{0}<>{0}", "\r\n", ex.Message, Olength, ret));
      }

      return ret;
    }

    /// <summary>
    /// Runs the chain backwards: decompress, decrypt with the given parts, then parse the text into
    /// a cHexFile. The step results are not checked, so a failed step appears as null content and a
    /// null return.
    /// </summary>
    public static cHexFile GetHexfileFromEncryptedCompressedData(byte[] EncryptedCompressedContent, int Part1, int Part2, int Part3)
    {
      cHexFile hexFile = null;
      byte[] EncryptedContent = default;
      string ReturnedContent = default;
      try
      {
        GetDecompressedBytes(EncryptedCompressedContent, ref EncryptedContent);
        GetDecryptedString(EncryptedContent, Part1, Part2, Part3, ref ReturnedContent);
        // A null ReturnedContent means decryption failed. It is replaced with an empty string so
        // the hashing below still has input.
        if (ReturnedContent != null)
        {
          hexFile = new cHexFile(ReturnedContent);
        }
        else
        {
          ReturnedContent = "";
        }

        // On every call, prints the sizes and MD5 hashes of the compressed input, the decompressed
        // ciphertext and the decrypted text, each hash as decimal bytes joined by ';'. If
        // decompression failed, hashing its null output throws and only the exception message is
        // printed.
        MD5 md5 = MD5.Create();
        string DebugContent;
        byte[] DBG_HashA = md5.ComputeHash(EncryptedCompressedContent);
        string DBG_InputFile = string.Join(";", GetStringArray(DBG_HashA));
        byte[] DBG_HashB = md5.ComputeHash(EncryptedContent);
        string DBG_Decompress = string.Join(";", GetStringArray(DBG_HashB));
        byte[] DBG_OrigPayload = Encoding.ASCII.GetBytes(ReturnedContent);
        byte[] DBG_HashC = md5.ComputeHash(DBG_OrigPayload);
        string DBG_OutputFile = string.Join(";", GetStringArray(DBG_HashC));
        DebugContent = string.Format("{0}< Debug output >{0}{1};{2};{0}{3};{4};{0}{5};{6};{0}", "\r\n", EncryptedCompressedContent.Count(), DBG_InputFile, EncryptedContent.Count(), DBG_Decompress, ReturnedContent.Length, DBG_OutputFile);
        Console.WriteLine(string.Format("ERR [GDB] :: {0}{1}{0}", "\r\n", DebugContent));
      }
      catch (Exception ex)
      {
        Console.WriteLine(string.Format("ERR [GDB] :: {0}{1}{0}", "\r\n", ex.Message));
      }

      return hexFile;
    }

    /// <summary>
    /// Turns each byte into its decimal text, so 0x0A becomes "10"; an empty array gives an empty
    /// array.
    /// </summary>
    private static string[] GetStringArray(byte[] Bytes)
    {
      string[] output = new string[Bytes.Count()];
      for (int i = 0; i <= Bytes.GetUpperBound(0); i++)
      {
        output[i] = Bytes[i].ToString();
      }
      return output;
    }
  }
}
