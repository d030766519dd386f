using System.IO;
using System.IO.Compression;
using System.Text;

namespace BancoDados
{
    /// <summary>
    /// Turns one GZip-compressed batch of the package back into its UTF-8 SQL text.
    /// </summary>
    internal class Decompresser
    {
        private string _DecompressedString;

        internal Decompresser(byte[] data)
        {
            using (StreamReader reader = new StreamReader(new GZipStream(new MemoryStream(data), CompressionMode.Decompress), Encoding.UTF8))
            {
                _DecompressedString = reader.ReadToEnd();
            }
        }

        internal string DecompressedString
        {
            get { return _DecompressedString; }
        }
    }
}
