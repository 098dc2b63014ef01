// Stand-in for ArcGIS (a host program that is not rebuilt here): instead of loading a JFL into a
// layer of an ArcMap document, it keeps what it was given beside the named map document, in
// "<document>.<layer>.jfl", one JFL after another.
using System.IO;

namespace pelritoMXD
{
    public class clsJFLtoMXD
    {
        /// <summary>Returns 0 once the JFL's features are kept for the layer.</summary>
        public int ConvertJFLtoMXD(string jfl, string mxd, string featclass, string layer)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(mxd)));
            File.AppendAllText(Path.ChangeExtension(mxd, "." + layer + ".jfl"), File.ReadAllText(jfl) + "\r\n");
            return 0;
        }
    }
}
