/*
 * Reads and writes the invoice requirements used by purchasing: global key/value settings,
 * per-supplier requirements, and an RFC's status in the EFOS list. Both saves are upserts, so
 * repeating them with the same key or supplier rewrites one row instead of adding rows. Empty or
 * null text is normalised in the SQL itself.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static partial class ComprasCfdiRequisitosDatos
{
    /// <summary>
    /// Materialises every row into a list. An empty table gives an empty list, not null.
    /// </summary>
    public static async Task<List<ConfigClaveValor>> ConfiguracionAsync(IDbConnection db)
        => [.. await db.QueryAsync<ConfigClaveValor>(
            "SELECT CCR_Clave AS Clave, CCR_Valor AS Valor, CCR_Nombre AS Nombre FROM dbo.ComprasCfdiRequisitoConfig;")];

    /// <summary>
    /// Null when the supplier has no requirement row.
    /// </summary>
    public static Task<CfdiRequisitoProveedorFila?> DelProveedorAsync(IDbConnection db, long provId)
        => db.QueryFirstOrDefaultAsync<CfdiRequisitoProveedorFila>(
            @"SELECT ComprasCfdiReqProveedorId AS Id, FormaPago AS Fp, UsoCfdi AS Uso,
                     MetodoPago AS Mp, OpinionCumplimiento AS Op, VigenciaOpinion AS Vig
              FROM dbo.ComprasCfdiRequisitoProveedor WHERE CON_ProveedorID = @p;",
            new { p = provId });

    /// <summary>Situación EFOS (Listado 69-B) del RFC; null si no viene en el listado.</summary>
    public static Task<string?> EfosSituacionAsync(IDbConnection db, string rfc)
        => db.QueryFirstOrDefaultAsync<string>(
            "SELECT CCR_Situacion FROM dbo.ComprasCfdiEFOS WHERE CCR_RFC = @r;", new { r = rfc.Trim() });

    /// <summary>
    /// Check-then-write upsert keyed by CCR_Clave. A null valor is already turned into an empty
    /// string in C#, and ISNULL repeats that guard on insert. nombre is written exactly as passed,
    /// null included.
    /// </summary>
    public static Task<int> GuardarConfigAsync(IDbConnection db, string clave, string valor, string nombre)
        => db.ExecuteAsync(
            @"IF EXISTS (SELECT 1 FROM dbo.ComprasCfdiRequisitoConfig WHERE CCR_Clave = @c)
                 UPDATE dbo.ComprasCfdiRequisitoConfig SET CCR_Valor = @v, CCR_Nombre = @n WHERE CCR_Clave = @c;
              ELSE INSERT INTO dbo.ComprasCfdiRequisitoConfig(CCR_Clave, CCR_Valor, CCR_Nombre) VALUES(@c, ISNULL(@v, ''), @n);",
            new { c = clave, v = valor ?? "", n = nombre });

    public static async Task<List<object>> ProveedoresAsync(IDbConnection db)
        => [.. await db.QueryAsync(SqlListarProveedores)];

    /// <summary>
    /// After this runs, DelProveedorAsync returns null for the supplier until
    /// GuardarDelProveedorAsync writes again.
    /// </summary>
    public static Task<int> BorrarDelProveedorAsync(IDbConnection db, long beId)
        => db.ExecuteAsync(
            "DELETE FROM dbo.ComprasCfdiRequisitoProveedor WHERE CON_ProveedorID = @b;", new { b = beId });

    /// <summary>
    /// MERGE on the supplier id either updates the row or inserts it. Empty strings for payment
    /// form, CFDI use and payment method become NULL through NULLIF, while op and vig are stored as
    /// passed. Both branches stamp the user and SYSDATETIME().
    /// </summary>
    public static Task<int> GuardarDelProveedorAsync(
        IDbConnection db, long beId, string? fp, string? uso, string? mp, string? op, DateTime? vig, string usuario)
        => db.ExecuteAsync(
            @"MERGE dbo.ComprasCfdiRequisitoProveedor AS d
              USING (VALUES(@b,@fp,@uso,@mp,@op,@vig)) AS u(p,fp,uso,mp,op,vig) ON d.CON_ProveedorID=u.p
              WHEN MATCHED THEN UPDATE SET FormaPago=NULLIF(u.fp,''), UsoCfdi=NULLIF(u.uso,''), MetodoPago=NULLIF(u.mp,''),
                   OpinionCumplimiento=u.op, VigenciaOpinion=u.vig, CCR_Usuario=@u, CCR_FechaUltCambio=SYSDATETIME()
              WHEN NOT MATCHED THEN INSERT(CON_ProveedorID,FormaPago,UsoCfdi,MetodoPago,OpinionCumplimiento,
                   VigenciaOpinion,CCR_Usuario,CCR_FechaUltCambio)
                   VALUES(u.p,NULLIF(u.fp,''),NULLIF(u.uso,''),NULLIF(u.mp,''),u.op,u.vig,@u,SYSDATETIME());",
            new { b = beId, fp, uso, mp, op, vig, u = usuario });

    /// <summary>
    /// Reads only the first DatosExpediente row and strips single quotes from the value. Null when
    /// the table is empty.
    /// </summary>
    public static Task<string?> PagoSegregadoAsync(IDbConnection db)
        => db.ExecuteScalarAsync<string?>(
            "SELECT TOP 1 REPLACE(PagoSegregado,'''','') FROM dbo.DatosExpediente;");
}
