/*
 * Builds the data and the printable PDF for one contra-receipt. Both public methods read the
 * receipt header view first. They return NoExiste when it is missing, and Ajeno when the caller's
 * clientePermitido delegate rejects its client, before any lines are read. InfoAsync returns the
 * lines with their summed total. FormatoAsync maps the lines into rows, fills a Scriban template
 * with them and renders the HTML to a Letter-size PDF. Each call opens its own connection from the
 * company context.
 */
using System.Collections.Concurrent;
using Dapper;
using Microsoft.Data.SqlClient;
using Scriban;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using SynoBex.Modulos.Finanzas.Servicios;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios;

public sealed class ContraReciboFormatoServicio
{
    private readonly ICompanyContext empresa;
    private readonly ILogoAssetService logos;
    private readonly IPlantillaDocService plantillas;
    private readonly IHtmlToPdf pdf;
    private readonly IContraReciboTemplateService plantillaCr;

    public ContraReciboFormatoServicio(ICompanyContext empresa, ILogoAssetService logos, IPlantillaDocService plantillas, IHtmlToPdf pdf, IContraReciboTemplateService plantillaCr)
    {
        this.empresa = empresa; this.logos = logos; this.plantillas = plantillas; this.pdf = pdf; this.plantillaCr = plantillaCr;
    }

    public async Task<(AccesoContraRecibo acceso, InfoContraRecibo? info)> InfoAsync(int id, Func<long, bool> clientePermitido)
    {
        using var c = new SqlConnection(empresa.ConnectionString);
        var cr = await c.QueryFirstOrDefaultAsync("SELECT * FROM fin.vwImpresionContraRecibo WHERE IdContraRecibo=@id;", new { id });
        if (cr == null) return (AccesoContraRecibo.NoExiste, null);
        // A null IdCliente becomes 0, so the permission delegate then decides on client 0.
        long idCliente = Convert.ToInt64((object)(cr.IdCliente ?? 0L));
        if (!clientePermitido(idCliente)) return (AccesoContraRecibo.Ajeno, null);
        // Lines are filtered by both receipt and client id, so only rows of the checked client are
        // read.
        var partidas = (await c.QueryAsync("SELECT * FROM fin.vwImpresionContraReciboPartidas WHERE IdContraRecibo=@id AND IdCliente=@idCliente;", new { id, idCliente })).ToList();
        // With no lines the total is 0.
        return (AccesoContraRecibo.Permitido, new InfoContraRecibo(cr.IdCliente, cr.Cliente, cr.FechaPago, partidas.Sum(p => (decimal)p.Total), partidas));
    }

    public async Task<(AccesoContraRecibo acceso, FormatoContraRecibo? formato)> FormatoAsync(int id, Func<long, bool> clientePermitido)
    {
        using var c = new SqlConnection(empresa.ConnectionString);
        var cr = await c.QueryFirstOrDefaultAsync("SELECT * FROM fin.vwImpresionContraRecibo WHERE IdContraRecibo=@id;", new { id });
        if (cr == null) return (AccesoContraRecibo.NoExiste, null);
        long idCliente = Convert.ToInt64((object)(cr.IdCliente ?? 0L));
        if (!clientePermitido(idCliente)) return (AccesoContraRecibo.Ajeno, null);
        // Name and currency come from the first active company row. The currency then limits the
        // lines, so lines in other currencies are left out of the printed format.
        var empresaNom = await c.ExecuteScalarAsync<string>("SELECT TOP(1) Nombre FROM app.Empresa WHERE Activo=1;");
        var moneda = await c.ExecuteScalarAsync<string>("SELECT TOP(1) Moneda FROM app.Empresa WHERE Activo=1;");
        var lineasFlex = await c.QueryAsync("SELECT * FROM fin.vwImpresionContraReciboPartidas WHERE IdContraRecibo=@id AND IdCliente=@idCliente AND Moneda=@moneda;", new { id, idCliente, moneda });
        // Null text columns become empty strings and null amounts become 0, so the template only
        // sees a null in Fecha.
        var lineas = lineasFlex.Select(i => new RenglonContraRecibo(
            Convert.ToString((object?)i.Concepto) ?? "",
            Convert.ToString((object?)i.Referencia) ?? "",
            (decimal?)i.CostoMXN ?? 0m,
            (decimal?)i.CostoUSD ?? 0m,
            (decimal?)i.Total ?? 0m,
            Convert.ToString((object?)i.Moneda) ?? "",
            (string?)i.Fecha)).ToList();

        // Templates read these members by name, so renaming one breaks any stored template that
        // uses it.
        var ctxScriban = new
        {
            folio = id,
            empresa = empresaNom,
            logo_src = logos.EmpresaLogo(),
            fecha = (DateTime?)cr.FechaPago,
            cliente = (string?)cr.Cliente,
            lineas,
            generado = DateTime.Now
        };

        var pDoc = await plantillas.ResolverPredeterminadaAsync("CONTRA_RECIBO");
        // A stored template is used only when the default document is in StaticFiles mode and has
        // non-blank HTML. Every other case uses the built-in default.
        string plantillaUsar = (pDoc != null && string.Equals(pDoc.Modo, "StaticFiles", StringComparison.OrdinalIgnoreCase) && !string.IsNullOrWhiteSpace(pDoc.HtmlScriban))
            ? pDoc.HtmlScriban!
            : plantillaCr.PlantillaDefault;

        string html;
        try
        {
            var tpl = Template.Parse(plantillaUsar);
            // A stored template with parse errors falls back to the default without raising.
            if (tpl.HasErrors)
            {
                tpl = Template.Parse(plantillaCr.PlantillaDefault);
            }

            html = await tpl.RenderAsync(ctxScriban);
        }
        catch
        {
            // Any parse or render failure retries with the default template and the same context.
            // A failure here propagates to the caller.
            var def = Template.Parse(plantillaCr.PlantillaDefault);
            html = await def.RenderAsync(ctxScriban);
        }

        // The footer is added after rendering, so it appears whichever template was used.
        html = logos.InyectarPieGeneradoPor(html);

        var bytes = await pdf.RenderAsync(html, new PdfOpciones
        {
            Formato = "Letter",
            MargenTop = "0.45in",
            MargenBottom = "0.45in",
            MargenLeft = "0.45in",
            MargenRight = "0.45in",
            Etiqueta = "ContraRecibo"
        });

        // Both the PDF bytes and the HTML they came from are returned.
        return (AccesoContraRecibo.Permitido, new FormatoContraRecibo(bytes, html));
    }
}
