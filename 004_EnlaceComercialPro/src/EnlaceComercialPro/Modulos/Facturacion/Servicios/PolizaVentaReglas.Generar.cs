/*
 * The sales-entry rules that FacturasSDKController.GenerarPolizas (generar-polizas) calls, under the names it
 * uses, joined to the members that do that work: the live definitions and the default one, the
 * lines of a definition (PolizaDefinitionEngine), the rounding line (ValidarCuadre) and the
 * description template (PolizaConcepto).
 */
using EnlaceComercialPro.Modulos.Facturacion.Datos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Servicios;

public static partial class PolizaVentaReglas
{
    public static Task<List<Definicion>> GetDefinicionesAsync(SqlConnection db) => FacturasPolizaDatos.DefinicionesVivasAsync(db);

    public static int? PrimeraDefinicionFacturaCliente(IEnumerable<Definicion> vivas) => DefinicionVentaPorOmision(vivas);

    public static Task<List<PolizaDefinitionEngine.PolizaLinea>> GenerarLineasAsync(SqlConnection db, long documentId, int defId, SqlTransaction trx, string? modoCuentas)
        => PolizaDefinitionEngine.GenerarLineasAsync(db, documentId, defId, trx);

    // A difference of cents goes to the rounding account; a larger one throws PolizaDescuadradaException.
    public static void AjustarRedondeo(List<PolizaDefinitionEngine.PolizaLinea> lineas, PolizaDefinitionEngine.PolizaLinea cuentaRedondeo)
        => PolizaDefinitionEngine.ValidarCuadre(lineas, cuentaRedondeo);

    public static string ArmarConcepto(string? plantilla, string? serie, string? folio, string? recipiente, long idDocumento, string? referencia, string? tipoDocumento)
        => PolizaConcepto.Armar(plantilla, tipoDocumento, serie, folio, idDocumento, recipiente, referencia);
}
