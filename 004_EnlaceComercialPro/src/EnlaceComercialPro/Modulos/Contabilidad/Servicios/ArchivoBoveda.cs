/*
 * The vault record of a tax-compliance document. Written from its caller (ExpedienteFiscalServicio):
 * the record replaces the period's previous one through ExpedienteFiscalDatos.ReemplazarDocumentoAsync,
 * which answers the paths of the replaced files.
 */
using SynoBex.Modulos.Contabilidad.Datos;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class ArchivoBoveda
{
    public static Task<List<string>> GuardarAsync(string connectionString, int idProvee, int anio, int mes, string tipo,
        string ruta, string usuario, string conclusion, string? dato, DateTime? vigencia)
        => ExpedienteFiscalDatos.ReemplazarDocumentoAsync(connectionString, idProvee, anio, mes, tipo, ruta, usuario, conclusion, dato ?? "", vigencia);
}
