/*
 * Computes a table-driven CRC over a file, reading 4096 bytes at a time, and returns it as
 * lower-case hex text. If the file cannot be opened, the error is logged and the result is an
 * empty string. A failure while hashing returns the exception message instead.
 */
using System;
using System.IO;
using ZenveLor;

namespace TELDAREL.Services
{
    public class TELDARELServicesUtils
    {
        public static string CalculateCRC32(string file)
        {
            try
            {
                using (FileStream stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read, 8192))
                {
                    // Starts with all 32 low bits set; the final value is formatted without any
                    // further change.
                    long result = 0xFFFFFFFF;
                    byte[] buffer = new byte[4097];
                    int readSize = 4096;
                    // The first block is read here and the rest inside CalculateCRCHashValue. An
                    // empty file leaves cnt at 0, so the result is "ffffffff".
                    int cnt = stream.Read(buffer, 0, readSize);
                    long[] crcTable = new long[257];
                    uint polynomial = 0xEDB88320;
                    long crc = 0;
                    long tempVar = 0;
                    try
                    {
                        crc = CreateCRC32Table(crcTable, polynomial, crc);
                        return CalculateCRCHashValue(stream, ref result, buffer, readSize, ref cnt, crcTable, ref tempVar);
                    }
                    catch (Exception ex)
                    {
                        return ex.Message;
                    }
                }
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        private static string CalculateCRCHashValue(FileStream stream, ref long result, byte[] buffer, int readSize, ref int cnt, long[] crcTable, ref long tempVar)
        {
            while (cnt > 0)
            {
                for (int i = 0; i <= cnt - 1; i++)
                {
                    // & binds tighter than ^, so this is (result & 255) ^ buffer[i], a table index
                    // from 0 to 255.
                    tempVar = result & 255 ^ buffer[i];
                    // Masking to bits 8 to 31, dividing by 256 and keeping 24 bits amounts to an
                    // unsigned right shift by 8 of the 32-bit register.
                    result = (result & 4294967040) / 256 & 16777215;
                    result = result ^ crcTable[tempVar];
                }
                cnt = stream.Read(buffer, 0, readSize);
            }
            // x2 only sets a minimum of two digits, so leading zeros are dropped: 0x0000abcd
            // prints as "abcd".
            return string.Format("{0:x2}", result);
        }

        private static long CreateCRC32Table(long[] crcTable, uint polynomial, long crc)
        {
            for (int i = 0; i <= 255; i++)
            {
                crc = i;
                for (int j = 8; j >= 1; j += -1)
                {
                    // Each table entry is i run through eight shift steps, xoring in the
                    // polynomial whenever the bit shifted out is 1.
                    if ((crc & 1) == 1)
                    {
                        // The same masking gives an unsigned one-bit right shift: clear bit 0,
                        // halve, and keep 31 bits.
                        crc = (crc & 4294967294) / 2 & 2147483647;
                        crc = crc ^ polynomial;
                    }
                    else
                    {
                        crc = (crc & 4294967294) / 2 & 2147483647;
                    }
                }
                crcTable[i] = crc;
            }
            return crc;
        }
    }
}
