/*
 * Wraps System.IO.Compression for COM callers: zipping a folder or a single file, and counting or
 * checking the entries of an existing archive. Each call opens and disposes its own archive, so
 * the methods share no state.
 */
using System.IO;
using System.IO.Compression;
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{

    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class ZipTools : IZipTools
    {
        public void CompressFiles(string zipFilePath, string folderContentsToCompress)
        {
            // A missing source folder makes the call do nothing and raise no error. An existing
            // archive is deleted first because CreateFromDirectory will not overwrite a file.
            if (Directory.Exists(folderContentsToCompress))
            {
                if (File.Exists(zipFilePath))
                {
                    File.Delete(zipFilePath);
                }
                ZipFile.CreateFromDirectory(folderContentsToCompress, zipFilePath);
            }
        }

        public int GetNumberOfFiles(string zipFilePath)
        {
            using (ZipArchive zip = ZipFile.OpenRead(zipFilePath))
            {
                return zip.Entries.Count;
            }
        }

        public bool HasValidFileCompressed(string zipFilePath, string extensionFileToCheck)
        {
            bool hasValidFile = false;
            using (var zip = ZipFile.OpenRead(zipFilePath))
            {
                foreach (var entry in zip.Entries)
                {
                    // The extension returned includes the dot, so extensionFileToCheck must look
                    // like ".xml"; lower-casing both sides ignores case.
                    if (Path.GetExtension(entry.FullName).ToLower().Equals(extensionFileToCheck.ToLower()))
                    {
                        hasValidFile = true;
                        break;
                    }
                }
            }


            return hasValidFile;
        }

        public void CompressFile(string fileToCompress, string zipFilePath)
        {
            // FileMode.Create replaces any existing archive, and the entry is named with the file
            // name alone, without its folder path.
            using (FileStream fileStreamCompressed = new FileStream(zipFilePath, FileMode.Create))
            {
                using (ZipArchive zippedFile = new ZipArchive(fileStreamCompressed, ZipArchiveMode.Create))
                {
                    zippedFile.CreateEntryFromFile(fileToCompress, Path.GetFileName(fileToCompress));
                }
            }
        }
    }
}
