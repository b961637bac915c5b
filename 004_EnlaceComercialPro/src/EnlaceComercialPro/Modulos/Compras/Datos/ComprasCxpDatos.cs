/*
 * Lists payable documents with a real balance that the caller computes as a SQL expression. It
 * skips cancelled documents, rows without a supplier, and three document types passed as
 * parameters.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

/// <summary>Documentos con saldo real.</summary>
public static class ComprasCxpDatos
{
    public static async Task<List<CxpFila>> DocumentosConSaldoAsync(
        IDbConnection db,
        string folioGasto,
        string folioNcargo,
        string folioFc,
        string saldoRealD)
    {
        // The flag decides which rows are set aside. When it is on, the origin filter becomes 1 =
        // 1 and rows referenced 'DESC. MONEDA' are excluded. When it is off, origin 19 is excluded
        // instead.
        var hayDescMoneda = await db.PorClaveBoolAsync("hayDescuentosDirectosPorMonedaEnCpSaldoDoc");
        var origen = hayDescMoneda ? "1 = 1" : "cps_cpsdocorigenid <> 19";
        var desc = hayDescMoneda ? " AND CPS_DOCREF <> 'DESC. MONEDA'" : "";
        var sql = $@"
SELECT CPS_CPSDOCCPSID, CPS_PROVEEDORID, CPS_TIPODOCID,
       CPS_DOCREF, CPS_FECHA, {saldoRealD} CPS_SALDO, CPS_SERIE, CPS_FOLIO, CPS_UUIDCFD,
       (SELECT top 1 REPLACE(CBF_CLAVETIPOCOMPROBANTE,'''','') FROM COMPRAS where CPS_CPSDOCCPSID = cps.CPS_CPSDOCCPSID) ctipo,
       add1 'dns_folio', add2 'dsg_folio'
FROM CPS_DOCCPS cps
WHERE {origen} and cps_status not in ('C') and cps_proveedorid > 0{desc}
  AND CPS.CPS_TIPODOCID NOT IN (@folioGasto, @folioNcargo, @folioFc)";
        // Allows 120 seconds, above ADO.NET's 30-second default.
        return [.. await db.QueryAsync<CxpFila>(sql, new { folioGasto, folioNcargo, folioFc }, commandTimeout: 120)];
    }
}
