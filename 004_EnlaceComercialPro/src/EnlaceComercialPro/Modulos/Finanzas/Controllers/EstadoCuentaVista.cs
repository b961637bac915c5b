// =====================================================================================
// Vista / Controller.View centralizada para el Reporte de estado de cuenta.
//
// Ambas pantallas (resumen y detallado) reciben las facturas del documento
// (EstadoCuentaDocumento) como modelo, llenando ViewBag con: cliente, período, días de crédito,
// datos fiscales de la empresa emisora y (solo en detallado) contrarrecibos.
// =====================================================================================
using Microsoft.AspNetCore.Mvc;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    /// <summary>
    /// Vista oficial de estado de cuenta.
    /// </summary>
    public static class EstadoCuentaVista
    {
        /// <summary>Rutas de las vistas .cshtml.</summary>
        public const string Resumen   = "~/Modulos/Finanzas/Views/EstadoCuentaResumen.cshtml";
        public const string Detallado = "~/Modulos/Finanzas/Views/EstadoCuentaDetallesCR.cshtml";

        /// <summary>
        /// Mostrar un estado de cuenta. Elige automáticamente la vista según
        /// <see cref="EstadoCuentaDocumento.Detallado"/> y llena los ViewBag que
        /// el Razor espera para encabezado fiscal, contrarrecibos, etc.
        /// </summary>
        public static ViewResult Mostrar(Controller c, EstadoCuentaDocumento d)
        {
            c.ViewBag.Cliente = d.Cliente;
            // When ConInicio is false, the start is passed as an empty string, so the view gets
            // only the end date. Both dates use the same year-month-day text format.
            c.ViewBag.Periodo = d.Periodo.ConInicio ? d.Periodo.Inicio.ToString("yyyy-MM-dd") : "";
            // The end date is always formatted, even when the period has no start.
            c.ViewBag.Fin = d.Periodo.Fin.ToString("yyyy-MM-dd");
            c.ViewBag.DiasCredito = d.DiasCredito;
            c.ViewBag.MiEmpresa = d.MiEmpresa;

            // Contrarecibos is only set for the detailed statement. In summary mode it is never
            // assigned, so reading it there yields null.
            if (d.Detallado)
                c.ViewBag.Contrarecibos = d.ContraRecibos;

            // The same Detallado flag picks the view path, so the Contrarecibos entry only goes to
            // the detailed view. The page model is just the invoice list, and everything else
            // travels through ViewBag.
            return c.View(d.Detallado ? Detallado : Resumen, d.Facturas);
        }
    }
}
