/*
 * Covers ZipTools in two tests. The first zips a two-file folder, counts and searches its entries,
 * then compresses a single file over the same archive; the second zips a missing folder.
 */
using System.IO;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class ZipToolsTests
    {
        [Fact]
        public void CompressFilesAndFile_CanBeCountedAndSearched()
        {
            using (var files = new TestFiles())
            {
                var tools = new ZipTools();
                var folder = Path.Combine(files.Folder, "docs");
                Directory.CreateDirectory(folder);
                File.WriteAllText(Path.Combine(folder, "factura.xml"), "<a/>");
                File.WriteAllText(Path.Combine(folder, "factura.pdf"), "pdf");
                var zip = Path.Combine(files.Folder, "docs.zip");

                tools.CompressFiles(zip, folder);
                Assert.Equal(2, tools.GetNumberOfFiles(zip));
                // The extension lookup ignores case, so ".XML" finds factura.xml, while ".txt"
                // matches nothing.
                Assert.True(tools.HasValidFileCompressed(zip, ".XML"));
                Assert.False(tools.HasValidFileCompressed(zip, ".txt"));

                tools.CompressFile(Path.Combine(folder, "factura.pdf"), zip);
                // Compressing one file to the existing path replaces the archive, so the count
                // drops from 2 to 1.
                Assert.Equal(1, tools.GetNumberOfFiles(zip));
            }
        }

        [Fact]
        public void CompressFiles_MissingFolderWritesNothing()
        {
            using (var files = new TestFiles())
            {
                var zip = Path.Combine(files.Folder, "none.zip");

                // A folder that does not exist raises no error; the call returns and no archive
                // file is created.
                new ZipTools().CompressFiles(zip, Path.Combine(files.Folder, "no-existe"));

                Assert.False(File.Exists(zip));
            }
        }
    }
}
