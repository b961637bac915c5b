/*
 * Provides static helpers for the purchasing controller, along with request and internal data
 * shapes. The helpers pull attribute text and decimal amounts from invoice XML elements,
 * neutralize spreadsheet cell text, validate year–month periods, take the first segment of a label
 * and look up configuration values by key. The XML readers turn a missing element or attribute
 * into an empty string and an unparseable amount into zero, so callers get neither null nor
 * exceptions from them. Payment-complement data is gathered as one ComplementoPago holding a list
 * of DocumentoRelacionado entries.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        /// <summary>
        /// A null element and a missing attribute both yield "", so passing the result to
        /// LeerDecimal then gives 0.
        /// </summary>
        internal static string LeerAtributo(XElement elemento, string nombre) => elemento?.Attribute(nombre)?.Value ?? "";
        /// <summary>
        /// Parses with the invariant culture, so "1,234.50" reads as 1234.50. Text that fails, such
        /// as "abc" or "", returns 0, which callers cannot tell apart from a real zero.
        /// </summary>
        internal static decimal LeerDecimal(string valor) => decimal.TryParse(valor, NumberStyles.Any, CultureInfo.InvariantCulture, out var d) ? d : 0m;
        internal static string LeerAtributoNodo(XElement elemento, string nombre)     => elemento?.Attribute(nombre)?.Value ?? "";
        internal static decimal LeerDecimalNodo(string valor) => decimal.TryParse(valor, NumberStyles.Any, CultureInfo.InvariantCulture, out var d) ? d : 0m;
        /// <summary>
        /// Prefixes an apostrophe when the text starts with =, +, -, @, a tab, CR or LF, or when
        /// its first non-blank character is one of =+-@, so a spreadsheet shows it as text instead
        /// of evaluating it. For example, "  =SUM(A1)" becomes "'  =SUM(A1)" and "-5" becomes
        /// "'-5"; null or empty gives "".
        /// </summary>
        internal static string CeldaSegura(object? valor)
        {
            var s = valor?.ToString() ?? "";
            if (s.Length == 0) return s;
            char c0 = s[0]; string sT = s.TrimStart();
            bool eq = "=+-@".IndexOf(c0) >= 0 || c0 == '\t' || c0 == '\r' || c0 == '\n'
                   || (sT.Length > 0 && "=+-@".IndexOf(sT[0]) >= 0);
            return eq ? "'" + s : s;
        }
                /// <summary>
                /// These two helpers behave exactly like LeerAtributo and LeerDecimal above.
                /// </summary>
                internal static string LeerAtributoXml(XElement elemento, string nombre) => elemento?.Attribute(nombre)?.Value ?? ""; internal static decimal LeerDecimalXml(string valor) => decimal.TryParse(valor, NumberStyles.Any, CultureInfo.InvariantCulture, out var d) ? d : 0m;
        /// <summary>
        /// Null is turned into "" before the call to ComprasService.Normalizar with argument 3.
        /// </summary>
        internal static string NormalizarTexto(string? texto) => Servicios.ComprasService.Normalizar(texto ?? "", 3);
        // Validación de rango genérica reutilizable (compras programadas, flujos).
        internal static bool PeriodoValido(int anio, int mes) => anio >= 2024 && anio <= 2100 && mes >= 1 && mes <= 12;
        /// <summary>
        /// Splits on the fullwidth bar "｜", not the ASCII "|", so "ABC ｜ Norte" gives "ABC" while
        /// "ABC | Norte" comes back whole after trimming; null gives "".
        /// </summary>
        internal static string PrimerSegmento(string? texto) => (texto ?? "").Split("｜")[0].Trim();

        /// <summary>
        /// Montos starts as an empty dictionary, so amounts can be added under long keys without a
        /// null check.
        /// </summary>
        private sealed class Acumulado { public long Id;
            public string? Nombre; public Dictionary<long, decimal> Montos = new(); }

        public sealed class PresupuestoGuardarReq { public string? Eje { get; set; } public int IdEje { get; set; } public int Anio { get; set; } public int Mes { get; set; } public decimal Monto { get; set; } public string? Comentario { get; set; } }
        public sealed class PresupuestoCopiarReq { public string? Eje { get; set; } public int AnioOrigen { get; set; } public int MesOrigen { get; set; } public int AnioDestino { get; set; } public int MesDestino { get; set; } public bool Sobrescribir { get; set; } }
        public class OcEnviarReq { public string? Para { get; set; } public string? Cc { get; set; } public string? Mensaje { get; set; } public int AccountId { get; set; } }
        public sealed class ReqLineaReq { public int LineaId { get; set; } public decimal CantidadCompra { get; set; } }
                /// <summary>
                /// Text fields start as "" and ObjetoImpuesto as "02", so an entry that is never
                /// filled carries no null strings.
                /// </summary>
                private sealed class DocumentoRelacionado { public string Uuid = "", Serie = "", Folio = "", Moneda = "", MetodoPago = "", ObjetoImpuesto = "02";
            public decimal Equivalencia, Parcialidad, SaldoAnterior, ImportePagado, SaldoInsoluto, BaseIva, ImporteIva, BaseRetencion, ImporteRetencion, TasaIva; public bool GravaIva, RetieneIva; }
        /// <summary>
        /// Moneda defaults to "MXN", Version to "2.0", and every other text field to "".
        /// </summary>
        private sealed class ComplementoPago { public string RfcEmisor = "", NombreEmisor = "", RegimenEmisor = "", RfcReceptor = "", NombreReceptor = "", RegimenReceptor = "", DomicilioReceptor = "", Uuid = "",
                Serie = "", Folio = "", FechaPago = "", Moneda = "MXN", Version = "2.0", FormaPago = "", NumOperacion = "", RfcOrdenante = "", CuentaOrdenante = "", RfcBeneficiario = "", CuentaBeneficiario = "",
                BancoOrdenante = "", LugarExpedicion = "", Fecha = "", Sello = "", NoCertificado = "", Certificado = "", CadenaOriginal = "", Xml = "", Error = "";
            /// <summary>
            /// TipoCambio starts at 1 and Documentos starts as an empty list.
            /// </summary>
            public decimal Monto, Subtotal, Impuestos, TipoCambio = 1, Total, Base16, Iva16, Base0, Iva0, Exento; public List<DocumentoRelacionado> Documentos = new(); }
                /// <summary>
                /// Both look up keys ignoring case and take the first match. When no key matches,
                /// ConfigValor returns null while ConfigTexto returns "".
                /// </summary>
                private static string ConfigValor(string k, ref ContextoConfigValor ctx) { return ctx.cfg.FirstOrDefault(c => string.Equals(c.Clave, k, StringComparison.OrdinalIgnoreCase))?.Valor; } private static string ConfigTexto(string k, ref ContextoConfigTexto ctx) { return ctx.cfg.FirstOrDefault(c => string.Equals(c.Clave, k, StringComparison.OrdinalIgnoreCase))?.Valor ?? ""; }
        private sealed class SugerenciaProducto
        {
            public long? productId { get; set; }
            public double confidence { get; set; }
            public string? reason { get; set; }
        }
        private sealed class FiltroBusqueda {
            public string? Texto, Proveedor, Estatus;
            public bool SoloPendientes, SoloVencidas;
            public string? Orden;
            public DateTime? Desde;
                        public bool Forzar;
            public string[] Terminos = Array.Empty<string>();
            /// <summary>
            /// Only Forzar, Texto, Proveedor, Estatus and the two flags count, so a filter with
            /// just Desde, Orden or Terminos set reports false.
            /// </summary>
            public bool Any => Forzar || !string.IsNullOrEmpty(Texto) || !string.IsNullOrEmpty(Proveedor) || !string.IsNullOrEmpty(Estatus)
                || SoloPendientes || SoloVencidas;
        }
            }
}
