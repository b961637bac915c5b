/*
 * Written from its caller (ExpedientesReciboPdfController): the stamped receipt as this generation
 * keeps it. The receipts table is dbo.NominasSat (its XmlTimbrado gzip-packed, read by
 * ExpedientesQueries.XmlReciboInfo); unpacking, safe parsing and the printable HTML and file name
 * are ExpedientesRecibosNominaController's and Nomina's CfdiNominaRepresentacionImpresa.
 */
using System.Xml.Linq;
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using Microsoft.Data.SqlClient;

namespace SynoBex.Modulos.Personal.Controllers;

internal static class NominaSql
{
    /// <summary>Tabla física de un nombre lógico: los recibos de nómina están en dbo.NominasSat.</summary>
    public static string Tabla(string nombre) => nombre == "recibos_nomina" ? "dbo.NominasSat" : "dbo." + nombre;
}

internal static class ExpedientesReciboPdfConexion
{
    public static async Task<bool> ExisteTablaAsync(this SqlConnection db, string tabla) =>
        await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID(@tabla, 'U') IS NULL THEN 0 ELSE 1 END", new { tabla }) == 1;

    public static Task<(byte[]? Xml, string? Uuid)> ObtenerXmlTimbradoReciboAsync(this SqlConnection db, int reciboId) =>
        ExpedientesQueries.XmlReciboInfo(db, reciboId);
}

internal static class BlobEmpaquetado
{
    /// <summary>Desempaqueta el XML guardado (gzip, con tope de tamaño).</summary>
    public static byte[] Desempaquetar(byte[] datos, int formato) => ExpedientesRecibosNominaController.Descomprimir(datos);
}

internal static class InfoDocumentoTimbrado
{
    public static XDocument ExtraerXml(byte[] xml) => ExpedientesRecibosNominaController.CargarXmlSeguro(xml);

    public static string RenderizarHtml(XDocument doc, string uuid, string? logo) => CfdiNominaRepresentacionImpresa.Render(doc, uuid, logo);

    public static string NombreArchivoPdf(XDocument doc, string uuid) => CfdiNominaRepresentacionImpresa.NombreArchivo(doc, uuid);
}
