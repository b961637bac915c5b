/*
 * Loads one customer's tax data by id from the current company's database and pairs it with a
 * summary derived from that data, returning null when no customer is found.
 */
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios;

public sealed class ResumenFiscalServicio(ICompanyContext empresa)
{
    public async Task<(ClienteFiscalLeido Cliente, ResumenFiscalCliente Resumen)?> ObtenerAsync(long id)
    {
        using var con = new SqlConnection(empresa.ConnectionString);
        var cliente = await ClienteFiscalLeido.ObtenerAsync(con, id);
        return cliente is null ? null : (cliente, ResumenFiscalCliente.DesdeCliente(cliente));
    }
}
