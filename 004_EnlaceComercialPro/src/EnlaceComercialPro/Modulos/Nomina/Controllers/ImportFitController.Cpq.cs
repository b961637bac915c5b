/*
 * ErrorHtml, which the CPQ actions (ImportFitController.EnviosCpq.cs) return on failure and no piece
 * defines, written from those calls: an HTML fragment for the page (htmx swaps it in) with the
 * message and its detail, both encoded.
 */
using System.Net;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    private ContentResult ErrorHtml(string mensaje, string? detalle) =>
        Content($"<div class=\"alert alert-danger\"><strong>{WebUtility.HtmlEncode(mensaje)}</strong>" +
                (string.IsNullOrEmpty(detalle) ? "" : $"<div class=\"small\">{WebUtility.HtmlEncode(detalle)}</div>") + "</div>",
                "text/html; charset=utf-8");
}
