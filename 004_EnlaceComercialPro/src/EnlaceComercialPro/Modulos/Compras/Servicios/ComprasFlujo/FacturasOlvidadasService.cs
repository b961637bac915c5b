/*
 * Supplier invoices with live debt for the accounts-payable dashboard, read through the procedure the
 * caller names as the official source (BriteVex.sp_CxP_ReceptoresPagoFacturas_v1) for a date window.
 * Columns are matched to CxpFila by name.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.CxP.Services;

public static class FacturasOlvidadasService
{
    public static async Task<List<CxpFila>> ListarFacturasSpAsync(SqlConnection db, DateTime desde, DateTime hasta)
    {
        await using var cmd = new SqlCommand("BriteVex.sp_CxP_ReceptoresPagoFacturas_v1", db) { CommandType = CommandType.StoredProcedure };
        cmd.Parameters.Add("@Desde", SqlDbType.DateTime2).Value = desde;
        cmd.Parameters.Add("@Hasta", SqlDbType.DateTime2).Value = hasta;
        var props = typeof(CxpFila).GetProperties().Where(p => p.CanWrite)
            .ToDictionary(p => p.Name, StringComparer.OrdinalIgnoreCase);
        var lista = new List<CxpFila>();
        await using var r = await cmd.ExecuteReaderAsync();
        while (await r.ReadAsync())
        {
            var f = new CxpFila();
            for (var i = 0; i < r.FieldCount; i++)
            {
                if (r.IsDBNull(i) || !props.TryGetValue(r.GetName(i), out var p)) continue;
                var t = Nullable.GetUnderlyingType(p.PropertyType) ?? p.PropertyType;
                p.SetValue(f, Convert.ChangeType(r.GetValue(i), t, System.Globalization.CultureInfo.InvariantCulture));
            }
            lista.Add(f);
        }
        return lista;
    }
}
