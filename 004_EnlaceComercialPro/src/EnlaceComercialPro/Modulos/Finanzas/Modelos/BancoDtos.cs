/*
 * Data classes for banking in the finance module. They cover references to stored CFDI used to
 * link bank movements, registered invoices that may match a statement charge, detail lines showing
 * which record paid which charge, and view models for the bank history and for uploading a
 * statement spreadsheet. They carry only properties and compute nothing.
 */
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Finanzas.Modelos
{
    /// <summary>
    /// Referencia de los CFDI ya guardados para el banco: IDs para vincular un
    /// movimiento sin copiar bytes, y la ruta física del XML para recuperar UUID/total
    /// sin re-extraer el PDF.
    /// </summary>
    public sealed class CfdiRef
    {
        /// <summary>
        /// All four IDs are nullable, so a reference may carry any subset of them.
        /// </summary>
        public long? DocumentID { get; set; }
        public long? FinancialOperationID { get; set; }
        public long? BusinessEntityID { get; set; }
        public long? ModuleID { get; set; }
        public string? XmlPath { get; set; }   // BelFileData.FilePath logico
        public string? Xml { get; set; }
        public string? Pdf { get; set; }
        public string? Uuid { get; set; }   // slot 32 guardado (sin segundo slot)
        public int Timbrada { get; set; }   // BelFinancialOperation.BEL_Timbrada
        public int EsRep { get; set; }      // 1 si la operación es un REP (sin UUID definitivo)
    }

    /// <summary>
    /// Una factura registrada en Enlace candidata a matchear un cargo de estado de cuenta
    /// (cancelación inteligente). Un CFDI se puede facturar de a poco: varias
    /// BelDocument con el mismo BEL_Source/SourceID y serie. Por eso el cargo completo
    /// se arma con la SUMA de estas, no con una sola.
    /// </summary>
    public sealed class FacturaCandidataCR
    {
        public long DocumentID { get; set; }
        public int Cancelada { get; set; }      // 0 = vigente, 1 = cancelada (D_Cancelada)
        public int Exacto { get; set; }         // 1 si FolCom coincidió exacto con lo que trae el cargo
        /// <summary>
        /// Both folio strings start empty rather than null.
        /// </summary>
        public string FolioBd { get; set; } = "";
        public string FolioCompleto { get; set; } = "";
    }

    /// <summary>
    /// Para que el usuario vea qué registros en Enlace abonaron a qué cargo del estado bancario.
    /// </summary>
    public sealed class DetalleMarcaCR
    {
        public string Folio { get; set; } = "";
        /// <summary>
        /// Nullable, so a detail line can show a folio with no linked document.
        /// </summary>
        public long? DocumentID { get; set; }
    }

    /// <summary>
    /// View model for the bank history screen: the listed movements, the date range and text
    /// filters, and the balance figures.
    /// </summary>
    public sealed class HistorialBancarioVista
    {
        public List<EstadoCuentaFila> Movimientos { get; set; } = new();
        public DateTime? FechaInicio { get; set; }
        public DateTime? FechaFin { get; set; }
        public string? Busqueda { get; set; }
        public string? TipoFiltro { get; set; }

        // Saldo y totales
        public decimal SaldoInicial { get; set; }
        public decimal TotalCargos { get; set; }
        public decimal TotalAbonos { get; set; }
        /// <summary>
        /// Stored rather than computed, so it matches the other totals only if it is set that way;
        /// for example, abonos of 1500 and cargos of 400 give 1100.
        /// </summary>
        public decimal TotalNeto { get; set; } // Abonos - Cargos
    }
    
    /// <summary>
    /// View model for uploading a statement: the spreadsheet, a result message with a success flag,
    /// the rows read, and their totals.
    /// </summary>
    public sealed class CargaEstadoBancoVista
    {
        public IFormFile ArchivoExcel { get; set; }
        public string Mensaje { get; set; } = string.Empty;
        public bool EsExito { get; set; }
        /// <summary>
        /// Starts as an empty list, so rows can be added without a null check.
        /// </summary>
        public List<EstadoCuentaFila> FilasLeidas { get; set; } = new();
        // Resumen
        public decimal TotalCargos { get; set; }
        public decimal TotalAbonos { get; set; }
    }
}
