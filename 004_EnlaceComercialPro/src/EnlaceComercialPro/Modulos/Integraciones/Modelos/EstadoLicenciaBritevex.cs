/*
 * Holds an installation's license status as a flat bag of optional values with no logic. Nearly
 * every property is nullable, so a status read only in part can still be kept, and null stays
 * distinct from false or zero.
 */
using System;
using System.Xml.Serialization;

namespace EnlaceComercialPro.Modulos.Integraciones.Modelos
{
    public class EstadoLicenciaBritevex
    {
        public string? Serie { get; set; }
        public string? Lote { get; set; }
        public int? ProductoId { get; set; }
        public string? Producto { get; set; }
        public string? RegistradoA { get; set; }
        public string? Rfc { get; set; }
        public string? TipoLicencia { get; set; }
        public string? Version { get; set; }
        public string? UltimaVersion { get; set; }
        public int? Usuarios { get; set; }
        public bool? Multiempresa { get; set; }
        public string? TipoEmpresa { get; set; }
        public bool? Vigente { get; set; }
        public bool? Activada { get; set; }
        public bool? Bloqueada { get; set; }
        public bool? Demo { get; set; }
        public bool? Obsoleta { get; set; }
        public bool? AptaParaCompra { get; set; }
        /// <summary>
        /// Dates stay as raw text and are never parsed here.
        /// </summary>
        public string? FechaActivacion { get; set; }
        public string? Vencimiento { get; set; }
        /// <summary>
        /// An int? keeps "unknown" (null) apart from zero days left.
        /// </summary>
        public int? DiasParaVencer { get; set; }
        public string? Distribuidor { get; set; }
        public string? UltimaFactura { get; set; }
        /// <summary>
        /// The only non-nullable flag, so it reads false unless set.
        /// </summary>
        public bool SesionExpirada { get; set; }
        public string? Error { get; set; } // por si algo falla
    }
}
