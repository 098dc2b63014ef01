/*
 * Two string extensions: one splits a GEOMETRYCOLLECTION text into its member geometries, the
 * other reduces a file's MD5 digest to an int.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace ReportGenerator.Extensions
{
    public static class StringExtension
    {
        #region "Geometry"
        public static string[] GeometryCollectionToList(this string value)
        {
            value = value.Replace("GEOMETRYCOLLECTION(", "");
            // Drops the last character, the collection's closing parenthesis.
            value = value.Remove(value.Length - 1);
            // Marks only the boundaries after a closing parenthesis, so commas inside each
            // geometry survive the split. "POINT(1 2),POINT(3 4)" gives "POINT(1 2)" and "POINT(3
            // 4)".
            value = value.Replace("),", ")¬");
            return value.Split('¬');
        }
        #endregion
        #region "Hash Values"
        public static int GetFileHashCode(this string file)
        {
            // A missing file returns -1.
            int result = -1;
            try
            {
                using (MD5 md5 = MD5.Create())
                {
                    if (File.Exists(file))
                    {
                        using (FileStream stream = File.OpenRead(file))
                        {
                            byte[] hash = md5.ComputeHash(stream);
                            // Only the first four of the sixteen digest bytes form the result.
                            result = BitConverter.ToInt32(hash, 0);
                        }
                    }
                }
            }
            catch (FileNotFoundException)
            {
            }
            catch (Exception error)
            {
                throw error;
            }
            return result;
        }
        #endregion
    }
}
