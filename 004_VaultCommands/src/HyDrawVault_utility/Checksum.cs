using System.IO;

namespace HyDrawVault_utility
{
    /// <summary>
    /// CRC-32 (IEEE, as zip uses) of a file's bytes, the same checksum the vault keeps for each
    /// version, so a local copy can be compared with the vault's without downloading it.
    /// </summary>
    public class Checksum
    {
        private static readonly uint[] table = CreateTable();

        private static uint[] CreateTable()
        {
            uint[] t = new uint[256];
            for (uint n = 0; n < 256; n++)
            {
                uint c = n;
                for (int k = 0; k < 8; k++)
                    c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
                t[n] = c;
            }
            return t;
        }

        /// <summary>The CRC-32 of the file's bytes as int (the unsigned value's bits).</summary>
        public int CalcCRC32(string path)
        {
            uint crc = 0xFFFFFFFF;
            foreach (byte b in File.ReadAllBytes(path))
                crc = table[(crc ^ b) & 0xFF] ^ (crc >> 8);
            return unchecked((int)~crc);
        }
    }
}
