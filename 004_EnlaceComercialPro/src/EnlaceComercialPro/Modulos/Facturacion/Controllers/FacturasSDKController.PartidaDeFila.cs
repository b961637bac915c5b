/*
 * Maps one database row, read as a dynamic object, into an anonymous invoice-line object by
 * reading fixed column names, using zero or an empty string for any null column.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using ModDB = EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers;

public partial class FacturasSDKController : ControllerBase
{
    /// <summary>
    /// Each field comes from a column with a different name, such as quantity from CTRANTERIOR and
    /// unit price from FECANTERIOR.
    /// </summary>
    private object Crudo(dynamic r)
    {
        // The discount uses the same quantity and price as the fields above, plus the TOTAL and
        // DESCUENTO columns, and is cast to double, while the other numeric fields stay decimal.
        return new
        {
            productoId = (long)(r.CONSECUTIVO ?? 0L),
            cantidad = Convert.ToDecimal(r.CTRANTERIOR ?? 0),
            precio = Convert.ToDecimal(r.FECANTERIOR ?? 0),
            descripcion = (string)(r.SERIE ?? ""),
            clave = (string)(r.FOLIO ?? ""),
            descuento = (double)CalcularDescuento(
                Convert.ToDecimal(r.CTRANTERIOR ?? 0),
                Convert.ToDecimal(r.FECANTERIOR ?? 0),
                Convert.ToDecimal(r.TOTAL ?? 0),
                Convert.ToDecimal(r.DESCUENTO ?? 0)),
            objetoImpuesto = (string)(r.RFC ?? ""),
            claveProdServ = (string)(r.RAZSOC ?? ""),
            claveUnidad = (string)(r.EMAIL ?? ""),
            unidad = (string)(r.NOPLAZO ?? ""),
            tasaIva = Convert.ToDecimal(r.CLAVEVEND ?? 0),
            tasaIeps = Convert.ToDecimal(r.CLAVECLI ?? 0)
        };
    }
}
