/*
 * Compile-only stand-in for the catalogue and document queries CartaPorteController.Catalogos reads
 * (CartaPorteRepository.SqlSelect*). Their text is not in the source: every member answers "", so
 * GET api/cartaporte/catalogos and documentos answer ok=false / 500 here.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

internal static class CartaPorteRepository
{
    internal const string SqlSelectCatalogoAutotransportes = "";
    internal const string SqlSelectCatalogoFiguraTrans = "";
    internal const string SqlSelectCatalogoOperadoresTms = "";
    internal const string SqlSelectDocumentosCartaPorte = "";
}
