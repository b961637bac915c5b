/*
 * Copies the logo path stored on the empresas row with IDEMPRESA 2 into the shared image folder as
 * britevex.png, and does so only once, because an existing copy is never overwritten.
 * SincronizarAsync reads the source path from the database and copies the file only if
 * EsImagenSegura accepts its extension, size and first twelve bytes. Any failure is logged as a
 * warning and never thrown.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;
public static class LogoEmpresaBritevex
{
    public static string RutaPublica() => System.IO.Path.Combine("imgempresas", "britevex.png");

    public static async Task SincronizarAsync(SqlConnection db, ILogger log)
    {
        try
        {
            // LogoEmpresaRuta.imgEmpresasDir must already be set; if it is null, Path.Combine
            // throws and the catch below logs it.
            var destino = System.IO.Path.Combine(LogoEmpresaRuta.imgEmpresasDir!, "britevex.png");
            // Once the copy exists, later changes to the source file are not picked up.
            if (System.IO.File.Exists(destino)) return;
            var path = await db.QueryFirstOrDefaultAsync<string>(
                "SELECT LogotipoPath FROM dbo.empresas WHERE IDEMPRESA = 2;");
            if (string.IsNullOrWhiteSpace(path) || !System.IO.File.Exists(path) || !EsImagenSegura(path)) return;
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(destino)!);
            System.IO.File.Copy(path, destino);
        }
        catch (Exception ex) { log.LogWarning(ex, "Logo de BriteVex no disponible."); }
    }

    public static bool EsImagenSegura(string ruta)
    {
        try
        {
            var tam = new System.IO.FileInfo(ruta).Length;
            // At most twelve bytes are read, and b[..n] passes only the bytes actually read, so a
            // shorter file gives a shorter span.
            Span<byte> b = stackalloc byte[12];
            // FileShare.ReadWrite lets the read succeed while another process holds the file open
            // for writing.
            using var fs = new System.IO.FileStream(ruta, System.IO.FileMode.Open, System.IO.FileAccess.Read,
                System.IO.FileShare.ReadWrite);
            var n = fs.Read(b);
            return ReglasEmpresaActiva.EsImagenPermitida(System.IO.Path.GetExtension(ruta), tam, b[..n]);
        }
        catch { return false; }
    }
}
