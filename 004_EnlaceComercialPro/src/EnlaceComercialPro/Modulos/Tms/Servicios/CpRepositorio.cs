/*
 * Carta Porte list, customer stamping level and save for CartaPorteController (Lista, Generar).
 * Written from its callers; the statements are not in the source (CartaPorteSql answers ""), so
 * these do not run here. The stamp itself is made by the ERP's plug-in, which leaves the UUID in
 * CP_CARTAPORTE.FOLIOFISCAL; Persistir reports it stamped when that folio is there.
 */
using System.Globalization;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static class CpRepositorio
{
    /// <summary>Cartas porte con filtros opcionales; las columnas salen de la primera fila.</summary>
    public static async Task<(List<IDictionary<string, object>> Rows, List<string> Columns)> ListarCPxAsync(
        SqlConnection conn, string host, int port, string? desde, string? hasta, int? estatus, long? cliente, string? buscar)
    {
        DateTime? d = DateTime.TryParse(desde, CultureInfo.InvariantCulture, DateTimeStyles.None, out var dv) ? dv.Date : null;
        DateTime? h = DateTime.TryParse(hasta, CultureInfo.InvariantCulture, DateTimeStyles.None, out var hv) ? hv.Date.AddDays(1) : null;
        var rows = (await conn.QueryAsync(CartaPorteSql.ListaCartasPorte, new
        {
            desde = d, hasta = h, estatus, cliente,
            buscar = buscar == null ? null : "%" + buscar.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%",
            host, port,
        })).Cast<IDictionary<string, object>>().ToList();
        var cols = rows.Count > 0 ? rows[0].Keys.ToList() : new List<string>();
        return (rows, cols);
    }

    /// <summary>Nivel de timbrado del cliente (0 si no tiene).</summary>
    public static async Task<int> NivelTimbradoClienteAsync(SqlConnection conn, long beid)
        => beid <= 0 ? 0 : await conn.ExecuteScalarAsync<int?>(CartaPorteSql.NivelTimbradoCliente, new { beid }) ?? 0;

    /// <summary>Guarda la Carta Porte; true si quedó timbrada (tiene folio fiscal).</summary>
    public static async Task<bool> PersistirAsync(SqlConnection conn, CpDatosCartaPorte datos, JsonElement mercancias,
        string usuario, bool sustituir, bool timbrar, CpSatCatalogosService? sat)
    {
        if (sat != null) sat.LlenarDomicilios(datos);
        long id = await conn.ExecuteScalarAsync<long?>(CartaPorteSql.GuardarCartaPorte, new
        {
            datos.DocumentoId, datos.ClienteBeid, datos.PesoBrutoTotal, datos.CodigoTransporte,
            datos.NumeroGuiaIdentificacion, datos.NombreIdentificacion, datos.Facturar, datos.NotasFactura,
            datos.Poblacion,
            DocumentosOrigen = JsonSerializer.Serialize(datos.DocumentoOrigen ?? new List<CpDocOrigenEntry>()),
            Domicilios = JsonSerializer.Serialize(datos.Domicilios),
            Mercancias = mercancias.ValueKind == JsonValueKind.Undefined ? "[]" : mercancias.GetRawText(),
            usuario, sustituir, timbrar,
        }) ?? 0;
        if (id <= 0 || !timbrar) return false;
        var uuid = await conn.ExecuteScalarAsync<string?>(
            "SELECT ISNULL(FOLIOFISCAL,'') FROM dbo.CP_CARTAPORTE WHERE CP_CARTAPORTE_ID=@id", new { id });
        return !string.IsNullOrWhiteSpace(uuid);
    }
}
