using System;
using System.IO;
using System.Security.Cryptography;

namespace DAL.Extensions
{
    public static class FileHashExtension
    {
        /// <summary>
        /// The first four bytes of the file's MD5 as an int (the rule of ReportGenerator's
        /// ReportGenerator.Extensions.StringExtension), or -1 when the file does not exist.
        /// </summary>
        public static int GetFileHashCode(this string file)
        {
            if (!File.Exists(file))
            {
                return -1;
            }
            using (MD5 md5 = MD5.Create())
            using (FileStream stream = File.OpenRead(file))
            {
                return BitConverter.ToInt32(md5.ComputeHash(stream), 0);
            }
        }
    }
}
