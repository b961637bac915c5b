/*
 * The two steps EmpresaInicialSetup.RegistrarAsync calls that stood nowhere, written from that
 * call: writing its status file, and reading the company's tax ID from the company database. The
 * query that reads the tax ID is not in the source, so LeerRfcAsync is compile-only and answers
 * empty values (RegistrarAsync then reports the tax ID as pending).
 */
namespace Intranet.Lib
{
    public static class EmpresasDatabaseBootstrap
    {
        /// <summary>Writes the text to the file, making its folder first (UTF-8 without BOM when no encoding is given).</summary>
        public static async System.Threading.Tasks.Task EscribirArchivoAsync(string ruta, string contenido, System.Text.Encoding? codificacion)
        {
            var carpeta = System.IO.Path.GetDirectoryName(ruta);
            if (!string.IsNullOrEmpty(carpeta)) System.IO.Directory.CreateDirectory(carpeta);
            await System.IO.File.WriteAllTextAsync(ruta, contenido, codificacion ?? new System.Text.UTF8Encoding(false));
        }
    }
}

namespace EnlaceComercialPro.UI
{
    public static class PickerDatosCatalogo
    {
        public static System.Threading.Tasks.Task<(string Rfc, string RegimenFiscal)> LeerRfcAsync(string conexion)
            => System.Threading.Tasks.Task.FromResult(("", ""));
    }
}
