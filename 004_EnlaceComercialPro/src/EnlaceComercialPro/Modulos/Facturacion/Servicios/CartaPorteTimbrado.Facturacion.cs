/*
 * The Carta Porte members that FacturasSDKController.TimbrarCartaPorte (the waybill stamping, [NonAction]) calls,
 * under the names it uses, joined to the Tms members that do that work: the complement check
 * (AsegurarAsync, reporting only when soloValidar) and the waybill's SAT-catalogue input (DesdeBdAsync).
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static partial class CartaPorteComplementoCfdi
{
    public static Task<Resultado> ResolverComplementoTimbreOperativoAsync(SqlConnection db, long documentId, bool soloValidar)
        => AsegurarAsync(db, documentId, configurar: !soloValidar);
}

public static partial class CartaPorteCatalogosSat
{
    public static Task<Entrada?> ObtenerEntradaAsync(SqlConnection db, long documentId) => DesdeBdAsync(db, documentId);
}
