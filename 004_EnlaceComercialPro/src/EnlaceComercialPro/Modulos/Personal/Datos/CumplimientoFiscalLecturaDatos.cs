/*
 * Read-only compliance checks: whether the fiscal file table exists, whether a housing-fund
 * certificate is stored for an issue date, and the company RFC, which is null when absent.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class CumplimientoFiscalLecturaDatos
{
    public static async Task<bool> ExpedienteFiscalExisteAsync(IDbConnection db)
    {
        var r = await db.ExecuteScalarAsync<int?>(CumplimientoFiscalLecturaSql.ExistenciaExpedienteFiscal);

        return r == 1;
    }

    public static async Task<bool> ConstanciaInfonavitGuardadaAsync(IDbConnection db, DateTime emision)
    {
        // Sends the year, the month and the date with its time removed, so any time of day on the
        // same calendar day gives the same match.
        var n = await db.ExecuteScalarAsync<int>(CumplimientoFiscalLecturaSql.ExistenciaConstanciaInfonavit, new
        {
            a = emision.Year,
            m = emision.Month,
            f = emision.Date
        });

        return n > 0;
    }

    public static Task<string?> RfcEmpresaComercialAsync(IDbConnection db)
        => db.ExecuteScalarAsync<string?>(CumplimientoFiscalLecturaSql.RfcEmpresaComercial);
}
