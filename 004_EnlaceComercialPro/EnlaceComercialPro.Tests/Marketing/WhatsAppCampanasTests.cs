/*
 * Tests the WhatsApp campaign service's private helpers, reached by reflection: the segment SQL
 * filter, phone normalization and template parameter resolution.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Marketing.Servicios;

namespace EnlaceComercialPro.Tests.Marketing;

public class WhatsAppCampanasTests
{
    private static readonly Type Svc = typeof(WhatsAppCampanasService);

    [Fact]
    public void Segmento_ScoreMinimoCuentaNulosComoCero_YLaCampanaVaComoParametro()
    {
        var p = new DynamicParameters();
        // A ScoreMin of 0 still adds a filter that treats a null score as 0, an empty city adds
        // nothing, and the campaign id is trimmed and bound as a parameter rather than written
        // into the SQL; an empty filter gives only " AND 1=1".
        var where = Privados.Llamar<string>(Svc, "ConstruirFiltro",
            new FiltroSegmento { ScoreMin = 0, Campania = " 14 ", Ciudad = "" }, p);

        Assert.StartsWith(" AND 1=1 AND ISNULL(c.Score,0) >= @fScoreMin AND EXISTS (", where);
        Assert.DoesNotContain("c.Ciudad", where);
        Assert.Equal("14", p.Get<string>("@fCampI"));
        Assert.Equal(" AND 1=1", Privados.Llamar<string>(Svc, "ConstruirFiltro", new FiltroSegmento(), new DynamicParameters()));
    }

    [Fact]
    public void Tanda_TelefonosConYSinLadaCompartenLlave()
    {
        // A ten-digit local number gains the 52 prefix, so both spellings normalize to
        // 525512345678, and the key strips that prefix back to 5512345678; null becomes "".
        var local = Privados.Llamar<string>(Svc, "NormalizarTelefono", "(55) 1234-5678");
        var conLada = Privados.Llamar<string>(Svc, "NormalizarTelefono", "+52 55 1234 5678");
        Assert.Equal("525512345678", local);
        Assert.Equal(local, conLada);
        Assert.Equal("5512345678", Privados.Llamar<string>(Svc, "LlaveTelefono", local));
        Assert.Equal("", Privados.Llamar<string>(Svc, "NormalizarTelefono", (string?)null));
    }

    [Fact]
    public void Tanda_ParametrosDePlantilla_TextoLiteralOCampoDelCliente()
    {
        // The lookup ignores case; a "campo" parameter reads a client field, any other type such
        // as "TEXTO" is taken literally, and a null value, an unknown field or a null parameter
        // all give "".
        var ctx = new Dictionary<string, string?>(StringComparer.OrdinalIgnoreCase) { ["Alumno"] = "Ana", ["Plantel"] = null };
        string Resolver(WaParam? x) => Privados.Llamar<string>(Svc, "ResolverParametro", x, ctx);

        Assert.Equal("Ana", Resolver(new WaParam { Tipo = "campo", Valor = "alumno" }));
        Assert.Equal("alumno", Resolver(new WaParam { Tipo = "TEXTO", Valor = "alumno" }));
        Assert.Equal("", Resolver(new WaParam { Tipo = "campo", Valor = "Plantel" }));
        Assert.Equal("", Resolver(new WaParam { Tipo = "campo", Valor = "Desconocido" }));
        Assert.Equal("", Resolver(null));

        // Malformed JSON yields an empty list rather than an exception.
        var leidos = Privados.Llamar<List<WaParam>>(Svc, "LeerParams", "[roto");
        Assert.Empty(leidos);
    }
}
