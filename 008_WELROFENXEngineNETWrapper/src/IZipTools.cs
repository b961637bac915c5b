using System;
using System.Runtime.InteropServices;
using System.IO.Compression;

namespace WELROFEN.XEngineNETWrapper
{
    #region Interface
    /// <summary>
    /// Dispatch-only COM interface, so keep every DispId stable. Per the comments, the two query
    /// methods throw when the zip file is missing, and the extension is passed without its leading
    /// dot. CompressFile takes the source file first and then the zip path, which is the reverse of
    /// the order in CompressFiles.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IZipTools
    {
        /// <summary>
        /// Regresa el numero de archivos existentes en un archivo comprimido.
        /// Si no se encuentra el archivo se lanza excepcion
        /// </summary>
        /// <param name="zipFilePath">Ruta en donde esta almacenado el archivo comprimido</param>
        /// <returns>Valor entero que representa la cantidad de archivos comprimidos.</returns>
        [DispId(1)]
        int GetNumberOfFiles(String zipFilePath);

        /// <summary>
        /// Nos dice si dentro de un archivo comprimido existe o no un archivo por su extensión.
        /// Si no se encuentra el archivo se lanza excepcion
        /// </summary>
        /// <param name="zipFilePath">Ruta de almacenamiento del archivo zip a revisar</param>
        /// <param name="extensionFileToCheck">Extensión del archivo que queremos revisar si existe o no en el archivo comprimido (sin el punto inicial antes de la extensión.)</param>
        /// <returns>Indica si existe o no al menos un archivo con la extensión seleccionada en el archivo comprimido.</returns>
        [DispId(2)]
        bool HasValidFileCompressed(string zipFilePath, string extensionFileToCheck);

        /// <summary>
        /// Comprime el contenido de una carpeta
        /// </summary>
        /// <param name="zipFilePath">Ruta donde se guardará el archivo comprimido</param>
        /// <param name="folderContentsToCompress">Ruta de la carpeta cuyo contenido se comprimira.</param>
         [DispId(3)]
        void CompressFiles(String zipFilePath, String folderContentsToCompress);

        /// <summary>
        /// Comprime un archivo individual
        /// </summary>
        /// <param name="fileToCompress">Archivo que se comprimira</param>
        /// <param name="zipFilePath">Ruta donde se guardará el archivo comprimido</param>
        [DispId(4)]
        void CompressFile(string fileToCompress, string zipFilePath);
    }
    #endregion
}
