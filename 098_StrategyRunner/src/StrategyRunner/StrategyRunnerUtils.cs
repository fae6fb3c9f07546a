using System;
using System.IO;
using System.Linq;

using VelnoMex;

using ZenveLor;

namespace StrategyRunner
{
  public class StrategyRunnerUtils
  {
    #region Crc32

    /// <summary>
    /// Calculates the CRC32 code for a particular file.
    /// </summary>
    /// <param name="file">The file name including the path to the file on which to perform the CRC.</param>
    /// <returns>CRC32 Hash Value.</returns>
    public static string CalculateCRC32(string file)
    {
      // An unreadable or missing file is logged and yields an empty string, while a failure during
      // hashing returns the exception message itself, so callers cannot tell a checksum from an
      // error by type.
      try
      {
        // stream to store the file in for reading purposes
        using (System.IO.FileStream stream = new System.IO.FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read, 8192))
        {
          // the CRC register starts as all ones
          System.Int64 result = 0xffffffff;
          // buffer holding the current segment of the file
          System.Byte[] buffer = new System.Byte[4097];
          // this is the max amount that we will ever read into the buffer
          System.Int32 readSize = 4096;
          // read the first segment of data into the buffer
          System.Int32 cnt = stream.Read(buffer, 0, readSize);
          // the CRC32 lookup table
          System.Int64[] crcTable = new System.Int64[257];
          // the polynomial value we are going to use in the CRC
          System.UInt32 polynomial = 0xedb88320;
          System.Int64 crc = 0;
          // temp variable
          System.Int64 tempVar = 0;
          try
          {
            // The table must be filled before hashing because every byte looks up an entry; the
            // returned value is not used.
            crc = CreateCRC32Table(crcTable, polynomial, crc);

            // now we run the overall hex of the file
            return CalculateCRCHashValue(stream, ref result, buffer, readSize, ref cnt, crcTable, ref tempVar);
          }
          catch (System.Exception ex)
          {
            return ex.Message;
          }
        }
      }
      catch (System.Exception ex)
      {
        modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
        return "";
      }
    }

    /// <summary>
    /// The private function to handle the crc32 hashing value...
    /// </summary>
    /// <param name="stream">The file stream to CRC.</param>
    /// <param name="result">The final result.</param>
    /// <param name="buffer">The contents of the file.</param>
    /// <param name="readSize">the size of the contents to read.</param>
    /// <param name="cnt">The number of bytes to read.</param>
    /// <param name="crcTable">The table to use for the CRC.</param>
    /// <param name="tempVar">A temp variable.</param>
    /// <returns>The CRC32 Hash Vlaue.</returns>
    private static string CalculateCRCHashValue(System.IO.FileStream stream, ref long result, byte[] buffer, int readSize,
        ref int cnt, long[] crcTable, ref long tempVar)
    {
      // The register is never inverted at the end, so the result is the bitwise complement of the
      // common CRC32 value.
      while (cnt > 0)
      {
        // go through each byte of the current segment
        for (int a = 0; a <= cnt - 1; a++)
        {
          // engage the CRC mathematical formula
          tempVar = (result & 0xFF ^ (long)buffer[a]);
          // Masking and dividing by 0x100 shifts the register right by 8 bits while staying within
          // 32 bits, since the register is held in a signed 64-bit value.
          result = ((result & 0xffffff00) / 0x100) & 0x00ffffff;
          result = result ^ crcTable[tempVar];
        }
        // now read the rest of the data from the file
        cnt = stream.Read(buffer, 0, readSize);
      }
      // save the hex values out as a number
      return String.Format("{0:x2}", result);

    }
    /// <summary>
    /// Initializes the CRC32 Table.
    /// </summary>
    /// <param name="crcTable">The CRC table to initialize.</param>
    /// <param name="polynomial">The polynomial to use.</param>
    /// <param name="crc">The CRC to update.</param>
    /// <returns>The CRC32 value after init.</returns>
    private static long CreateCRC32Table(long[] crcTable, uint polynomial, long crc)
    {
      // fills the CRC32 table with one entry for each byte value
      for (int i = 0; i <= 255; i++)
      {
        // set the CRC value to the value we loop to (naturally starts at 0)
        crc = i;

        // Eight shift-and-xor steps per entry process one byte, least significant bit first,
        // matching the reflected polynomial.
        for (int j = 8; j >= 1; j += -1)
        {
          if ((crc & 1) == 1)
          {
            // shift right one bit, then xor the polynomial
            crc = (((crc & 0xfffffffe) / 0x02) & 0x7fffffff) ^ polynomial;
          }
          else
          {
            // shift right one bit
            crc = (((crc & 0xfffffffe) / 0x02) & 0x7fffffff);
          }

        }
        // add the crc to the CRCTable
        crcTable[i] = crc;
      }


      // This returns only the last entry computed, which is table index 255.
      return crc;
    }
    #endregion

  }
}
