/*
 * A SolicitudRutaSibuac carries the lookup inputs. A ConsultaRutaSibuac carries the outcome: a
 * nullable RutaSibuac, the Fuente text and an optional Error. A route lists its TramoFleteDto
 * booths, each with its own kilometres and toll.
 */
using System;
using System.Collections.Generic;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace EnlaceComercialPro.Modulos.Integraciones.Modelos
{
    /// <summary>
    /// Vehiculo is a bare integer code, and Detallada is a flag passed through as given.
    /// </summary>
    public sealed record SolicitudRutaSibuac(string EstadoOrigen, string CiudadOrigen, string EstadoDestino, string CiudadDestino, int Vehiculo, bool Detallada);

    public sealed class RutaSibuac
    {
        /// <summary>
        /// Text properties start as empty strings, so they are never null after construction unless
        /// set to null.
        /// </summary>
        public string Origen { get; set; } = "";
        public string Destino { get; set; } = "";
        public string Tiempo { get; set; } = "";
        public decimal DistanciaKm { get; set; }
        /// <summary>
        /// Stored separately from Tramos, and nothing here sums the tramo tolls into it.
        /// </summary>
        public decimal PeajeTotal { get; set; }
        public List<TramoFleteDto> Tramos { get; set; } = new();
    }

    public sealed class ConsultaRutaSibuac
    {
        /// <summary>
        /// Null when no route is available, so callers check it before reading.
        /// </summary>
        public RutaSibuac? Ruta { get; set; }
        public string Fuente { get; set; } = "";
        public string? Error { get; set; }
    }

    public sealed class TramoFleteDto
    {
        public string Caseta { get; set; } = "";
        public string Carretera { get; set; } = "";
        public decimal Km { get; set; }
        public decimal Peaje { get; set; }
    }

    /// <summary>
    /// Pairs each name with its numeric code for both state and city.
    /// </summary>
    public sealed record CiudadNac(int EstadoCodigo, string Estado, int CiudadCodigo, string Ciudad);

    /// <summary>
    /// Carries only a message, with no inner exception.
    /// </summary>
    public sealed class RutaInvalidaException : Exception
    {
        public RutaInvalidaException(string m) : base(m) { }
    }
}
