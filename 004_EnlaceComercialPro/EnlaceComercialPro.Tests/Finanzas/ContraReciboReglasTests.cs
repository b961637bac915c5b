/*
 * Checks the counter-receipt formatting, e-mail and evidence-file rules directly, without
 * controllers. ReglasContraReciboFormato builds the print model by grouping lines by plant,
 * summing and HTML-encoding text. ReglasContraReciboCorreo validates the recipient, names zip
 * entries and builds the subject and body. ArchivosContraRecibo compares file bytes with the
 * declared extension.
 */
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using SynoBex.Modulos.Finanzas.Servicios;
using Xunit;

namespace EnlaceComercialPro.Tests.Finanzas;

public class ContraReciboReglasTests
{
    /// <summary>
    /// The model is only reachable as object, so its properties are read by name through
    /// reflection.
    /// </summary>
    private static object? Prop(object o, string nombre) => o.GetType().GetProperty(nombre)!.GetValue(o);

    [Fact]
    public void Formato_agrupa_por_planta_suma_y_codifica_el_html()
    {
        var renglones = new[]
        {
            new RenglonContraRecibo("A1", "01/02/2025", 100m, 16m, 116m, "Factura", " norte "),
            new RenglonContraRecibo("A2", "02/02/2025", 50.004m, 8m, 58.004m, "Factura", "Norte"),
            new RenglonContraRecibo("<b>", "03/02/2025", 10m, 0m, 10m, "Nota", null!),
        };

        // Plant names are trimmed and uppercased, so " norte " and "Norte" form one NORTE group,
        // and a null plant goes to SIN PLANTA. NORTE's subtotal is 100 + 50.004 = 150.004, shown
        // as "150.00", and its total is 116 + 58.004 = 174.004, shown as "174.00".
        var m = ReglasContraReciboFormato.Modelo(7, null, null, null, "Cliente & Hijos", renglones, new DateTime(2025, 2, 9));

        var grupos = ((System.Collections.IEnumerable)Prop(m, "grupos")!).Cast<object>().ToList();
        Assert.Equal(new[] { "NORTE", "SIN PLANTA" }, grupos.Select(g => (string)Prop(g, "llave")!));
        Assert.Equal("150.00", Prop(grupos[0], "subtotal_grupo"));
        Assert.Equal("174.00", Prop(grupos[0], "total_grupo"));
        // Folios and the client name are HTML-encoded inside the model itself.
        Assert.Equal("&lt;b&gt;", Prop(((System.Collections.IEnumerable)Prop(grupos[1], "items")!).Cast<object>().Single(), "folio_factura"));
        // With the issuer arguments left null, the model falls back to EmisorPorOmision.
        Assert.Equal(ReglasContraReciboFormato.EmisorPorOmision, Prop(m, "empresa_emisora"));
        Assert.Equal("Cliente &amp; Hijos", Prop(Prop(m, "maestro")!, "official_name"));
        Assert.Equal("09/02/2025", Prop(Prop(m, "maestro")!, "fecha_cr_formateada"));
        Assert.Equal(true, Prop(m, "mostrar_agrupacion"));
    }

    [Fact]
    public void Sin_plantas_no_se_muestra_la_agrupacion()
    {
        // A single SIN PLANTA group means no line had a plant, so grouping is hidden.
        Assert.False(ReglasContraReciboFormato.MostrarAgrupacion(new[] { ReglasContraReciboFormato.SinPlanta }));
        Assert.True(ReglasContraReciboFormato.MostrarAgrupacion(new[] { "NORTE" }));
    }

    /// <summary>
    /// ErrorDestino trims the address and returns null when it is acceptable. Several recipients
    /// separated by ';', a display name with angle brackets, or text without an address shape each
    /// get their own message constant.
    /// </summary>
    [Theory]
    [InlineData(null, ReglasContraReciboCorreo.MsgSinDestino)]
    [InlineData("a@b.mx; c@d.mx", ReglasContraReciboCorreo.MsgUnSoloDestino)]
    [InlineData("Ana <a@b.mx>", ReglasContraReciboCorreo.MsgDestinoInvalido)]
    [InlineData("no-es-correo", ReglasContraReciboCorreo.MsgDestinoInvalido)]
    [InlineData(" cobranza@cliente.mx ", null)]
    public void Correo_acepta_un_solo_destino_valido(string? destino, string? esperado)
        => Assert.Equal(esperado, ReglasContraReciboCorreo.ErrorDestino(destino));

    [Fact]
    public void Correo_da_nombres_unicos_a_los_adjuntos_del_zip()
    {
        // Duplicates are found without regard to case and after dropping the directory. Each
        // repeat gets " (n)", where n is the occurrence count, and keeps its own casing: the
        // second and third a.pdf become "A (2).pdf" and "a (3).pdf".
        var nombres = ReglasContraReciboCorreo.NombresZip(new[] { ("c:/x/a.pdf", ".pdf"), ("A.PDF", ".pdf"), ("a.pdf", ".pdf"), ("b.xml", ".xml") });

        Assert.Equal(new[] { "a.pdf", "A (2).pdf", "a (3).pdf", "b.xml" }, nombres);
    }

    [Fact]
    public void Correo_asunto_en_una_linea_y_cuerpo_codificado()
    {
        // CR and LF are each replaced by a space, which explains the double space, so the subject
        // stays on one header line.
        Assert.Equal("Contra Recibo #5 - ACME  SA", ReglasContraReciboCorreo.Asunto(5, "ACME\r\nSA"));

        // An empty third argument and angle brackets in the client and folio test that every value
        // is encoded before it reaches the HTML body.
        var html = ReglasContraReciboCorreo.Html(5, "<ACME>", "", new[] { new ReglasContraReciboCorreo.Partida("F<1>", "01/01/2025", 10m) });
        Assert.Contains("&lt;ACME&gt;", html);
        Assert.Contains("F&lt;1&gt;", html);
        Assert.DoesNotContain("<ACME>", html);
    }

    /// <summary>
    /// The leading bytes must fit the extension, compared without regard to case. XML may start
    /// with a UTF-8 BOM and whitespace before '&lt;', JPEG bytes under .pdf fail, and .exe is not
    /// accepted.
    /// </summary>
    [Theory]
    [InlineData(".pdf", new byte[] { (byte)'%', (byte)'P', (byte)'D', (byte)'F' }, true)]
    [InlineData(".PNG", new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G', 0, 0, 0, 0 }, true)]
    [InlineData(".xml", new byte[] { 0xEF, 0xBB, 0xBF, (byte)' ', (byte)'<' }, true)]
    [InlineData(".pdf", new byte[] { 0xFF, 0xD8, 0xFF, 0 }, false)]
    [InlineData(".exe", new byte[] { (byte)'M', (byte)'Z', 0, 0 }, false)]
    public void Evidencia_el_contenido_debe_coincidir_con_la_extension(string ext, byte[] datos, bool esperado)
        => Assert.Equal(esperado, ArchivosContraRecibo.ContenidoCoincide(ext, datos));
}
