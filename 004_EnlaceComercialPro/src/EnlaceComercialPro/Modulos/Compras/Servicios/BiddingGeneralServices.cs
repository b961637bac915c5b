/*
 * The two helpers the supplier portal's uploads call (written from PortalProveedorController):
 * the uploads table, created on first use with the columns PortalProveedorDatos reads and writes,
 * and the file name kept with an upload.
 */
using System.Data;
using Dapper;

namespace Enlace.Compras.Services;

public static class BiddingGeneralServices
{
    public const int MaxNombreArchivo = 255;

    public static Task EnsureTableAsync(IDbConnection db) => db.ExecuteAsync(@"
IF OBJECT_ID('dbo.Portal_ProveedorCargas','U') IS NULL
CREATE TABLE dbo.Portal_ProveedorCargas (
    Id BIGINT IDENTITY(1,1) PRIMARY KEY, BeId BIGINT NOT NULL, RfcEmisor NVARCHAR(13) NULL, Uuid NVARCHAR(40) NULL,
    Serie NVARCHAR(50) NULL, Folio NVARCHAR(50) NULL, Total DECIMAL(18,2) NULL, FechaEmision DATETIME2 NULL,
    XmlNombre NVARCHAR(255) NULL, XmlBytes VARBINARY(MAX) NULL, PdfNombre NVARCHAR(255) NULL, PdfBytes VARBINARY(MAX) NULL,
    UploadedBy NVARCHAR(100) NULL, Estado NVARCHAR(30) NULL, Tipo NVARCHAR(30) NULL, OcId BIGINT NULL, OcFolio NVARCHAR(50) NULL,
    MotivoRechazo NVARCHAR(500) NULL, StatusChangedAt DATETIME2 NULL, StatusChangedByUsername NVARCHAR(100) NULL,
    StatusChangedByName NVARCHAR(200) NULL, CreatedAt DATETIME2 NOT NULL DEFAULT SYSUTCDATETIME())");

    /// <summary>Only the file's own name, with characters not allowed in a file name turned into '_', cut to 255.</summary>
    public static string NormalizaTroncaSafe(string? nombre)
    {
        var invalidos = Path.GetInvalidFileNameChars();
        var limpio = new string(Path.GetFileName((nombre ?? "").Replace('\\', '/')).Select(c => Array.IndexOf(invalidos, c) >= 0 ? '_' : c).ToArray()).Trim();
        return limpio.Length > MaxNombreArchivo ? limpio[..MaxNombreArchivo] : limpio;
    }
}
