/*
 * Runs single Dapper queries and inserts for received electronic invoices on a connection the
 * caller has already opened. Lookups by RFC or UUID compare against trimmed, upper-cased column
 * values, so the caller must pass keys already normalised, as the parameters named uuidMayus show.
 * Registration pairs existence checks (CfdiRegistradoAsync, DatosFiscalesExistenAsync) with the
 * matching inserts, so a caller can skip rows that are already present. The SAT catalogue and RFC
 * lookups return null when nothing matches rather than throwing.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>Operaciones de datos de ComprasCfdiRecibido (conexión ya abierta).</summary>
public static partial class ComprasCfdiRecibidoDatos
{
    public static Task<long?> EntidadPorRfcMayorAsync(IDbConnection db, string rfc)
        => db.QueryFirstOrDefaultAsync<long?>(
            "SELECT TOP 1 CON_ProveedorID FROM dbo.CON_Proveedores WHERE UPPER(LTRIM(RTRIM(CON_RFC))) = @rfc;",
            new { rfc });

    /// <summary>
    /// saldoRealD is a SQL expression spliced into the select list, so it is evaluated in the scope
    /// of aliases d and p to produce CFD_SaldoReal. The UUID itself is passed as a parameter.
    /// Returns a dynamic row, or null.
    /// </summary>
    public static Task<object?> FacturaPorUuidAsync(IDbConnection db, string uuid, string saldoRealD)
        => db.QueryFirstOrDefaultAsync(
            $@"SELECT d.CFD_DocId, d.CFD_Serie, d.CFD_Folio, d.CFD_Status, d.CFD_UUIDRef,
                      d.CFD_TotalPago1,
                      ({saldoRealD}) AS CFD_SaldoReal,
                      p.CON_ProveedorID, p.CON_Clave, p.CON_RazonSocial, p.CON_RFC
               FROM dbo.ComprasCfdiRecibido d
               JOIN dbo.CON_Proveedores p ON p.CON_ProveedorID = d.CFD_ProveedorID
               WHERE d.CFD_UUID = @u;",
            new { u = uuid });

    /// <summary>
    /// Unlike EntidadPorRfcMayorAsync, this keeps only active suppliers that are not logically
    /// deleted, and it orders by id so the lowest id wins. Up to five rows are read but only the
    /// first is returned, or null.
    /// </summary>
    public static async Task<object?> ProveedorExistenteAsync(IDbConnection db, string rfc)
    {
        var filas = await db.QueryAsync(
            @"SELECT TOP (5) CON_ProveedorID, CON_Clave, CON_RazonSocial, CON_NomComercial, CON_RFC
              FROM dbo.CON_Proveedores
              WHERE UPPER(LTRIM(RTRIM(CON_RFC))) = @rfc
                AND CON_Activo = 1
                AND ISNULL(CON_BajaLog, 0) = 0
              ORDER BY CON_ProveedorID;",
            new { rfc });
        return filas.FirstOrDefault();
    }

    /// <summary>
    /// The join keeps only detail rows whose UUID is also registered in CFDIRecibidos. Returns the
    /// first detail id, or null.
    /// </summary>
    public static Task<long?> DocumentoAsignadoAsync(IDbConnection db, string uuidMayus)
        => db.QueryFirstOrDefaultAsync<long?>(
            @"SELECT TOP 1 d.CFD_Id FROM dbo.CxPCFDMps_Detalle d
              JOIN dbo.CFDIRecibidos c ON c.CFDR_CFDI_ID = d.CFDI_UUID
              WHERE UPPER(LTRIM(RTRIM(d.CFDI_UUID))) = @u;",
            new { u = uuidMayus });

    /// <summary>
    /// Null both when the supplier has no config row and when the column itself is null.
    /// </summary>
    public static Task<int?> TipoDocImportacionAsync(IDbConnection db, long provId)
        => db.QueryFirstOrDefaultAsync<int?>(
            @"SELECT CxP_TipoDocImportacion FROM dbo.CxP_ProveedorConfig WHERE CON_ProveedorID = @p;",
            new { p = provId });

    /// <summary>
    /// Here the stored id is upper-cased but not trimmed, so padded values will not match
    /// uuidMayus.
    /// </summary>
    public static async Task<bool> CfdiRegistradoAsync(IDbConnection db, string uuidMayus)
    {
        var n = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM dbo.CFDIRecibidos WHERE UPPER(CFDR_CFDI_ID) = @u;",
            new { u = uuidMayus });
        return n > 0;
    }

    public static Task<long> InsertarCfdiAsync(IDbConnection db, object p)
        => db.ExecuteScalarAsync<long>(SqlInsertarCfdi, p);

    public static Task<int> InsertarConceptoAsync(IDbConnection db, object p)
        => db.ExecuteAsync(SqlInsertarConcepto, p);

    /// <summary>
    /// Both SAT catalogue lookups return the first description for the key, or null when the key is
    /// absent.
    /// </summary>
    public static Task<string?> DescripcionClaveProdServAsync(IDbConnection db, string c)
        => db.ExecuteScalarAsync<string?>(
            "SELECT TOP 1 CBF_DESCRIPCION FROM dbo.SAT_CFDIClaveProdSer WHERE CBF_ClaveProdSer = @c;",
            new { c });

    public static Task<string?> NombreClaveUnidadAsync(IDbConnection db, string c)
        => db.ExecuteScalarAsync<string?>(
            "SELECT TOP 1 CBF_Descripcion FROM dbo.SAT_CFDIClaveUnidad WHERE CBF_ClaveUnidad = @c;",
            new { c });

    /// <summary>
    /// Lets a caller skip InsertarDatosFiscalesAsync when the document already has a fiscal row.
    /// </summary>
    public static async Task<bool> DatosFiscalesExistenAsync(IDbConnection db, long docId)
    {
        var n = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM dbo.ComprasPlanPagoFiscal WHERE Ca_CFD_DOCID = @d;",
            new { d = docId });
        return n > 0;
    }

    public static Task<int> InsertarDatosFiscalesAsync(IDbConnection db, object p)
        => db.ExecuteAsync(SqlInsertarFiscales, p);

    public static Task<int> RegistrarCapturaAsync(IDbConnection db, long docId, string usuario, string origen)
        => db.ExecuteAsync(
            "INSERT INTO dbo.ComprasCfdiCaptura (CfdR_CFD_Id, CaP_Usuario, CaP_Origen) VALUES (@doc, @usuario, @origen);",
            new { doc = docId, usuario, origen });

    /// <summary>
    /// Filters only on CON_FisicaMoral='F', so when several entities qualify, any one of them may
    /// be returned. Only Rfc is selected, so other RfcEntidadFila members keep their defaults.
    /// </summary>
    public static Task<Modelos.RfcEntidadFila?> RfcEmpresaAsync(IDbConnection db)
        => db.QueryFirstOrDefaultAsync<Modelos.RfcEntidadFila>(
            "SELECT CAST(CON_RFC_Primario AS nvarchar(20)) AS Rfc FROM dbo.CON_EntidadFiscal WHERE CON_FisicaMoral='F';");

    /// <summary>
    /// Links supplier to fiscal entity through CON_Clave = CON_ClaveEntidad and also returns the
    /// one-character Fm value. Null when the supplier or its entity is missing.
    /// </summary>
    public static Task<Modelos.RfcEntidadFila?> RfcEntidadAsync(IDbConnection db, long provId)
        => db.QueryFirstOrDefaultAsync<Modelos.RfcEntidadFila>(
            @"SELECT CAST(e.CON_RFC_Primario AS nvarchar(20)) AS Rfc, CAST(e.CON_FisicaMoral AS varchar(1)) AS Fm
              FROM dbo.CON_Proveedores p JOIN dbo.CON_EntidadFiscal e ON e.CON_ClaveEntidad = p.CON_Clave
              WHERE p.CON_ProveedorID = @p;",
            new { p = provId });
}
