/*
 * Builds a resource set in memory with a BatchCount entry and a gzip-compressed Batch1. The test
 * reads it back through BatchFacade and checks the batch text and its size.
 */
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Resources;
using System.Text;
using Xunit;

namespace BancoDados.Tests
{
    public class PackageTests
    {
        [Fact]
        public void CompressedBatchComesBackThroughDecompresser()
        {
            MemoryStream zipped = new MemoryStream();
            // The GZipStream must be disposed before zipped.ToArray so all compressed data and the
            // gzip trailer are written. MemoryStream.ToArray still works after the stream is
            // closed.
            using (GZipStream zip = new GZipStream(zipped, CompressionMode.Compress))
                zip.Write(Encoding.UTF8.GetBytes("SELECT 1"), 0, 8);
            MemoryStream resources = new MemoryStream();
            ResourceWriter writer = new ResourceWriter(resources);
            writer.AddResource("BatchCount", "1");
            writer.AddResource("Batch1", zipped.ToArray());
            writer.Generate();
            resources.Position = 0;

            IBatchFile<string> file = new BatchFacade(false).get_string_batch_file_from_compressed_resource_sets(new ResourceSet(resources), 1, true);

            Assert.Equal("SELECT 1", file.batch.Single());
            Assert.Equal(8, file.size);
        }
    }
}
