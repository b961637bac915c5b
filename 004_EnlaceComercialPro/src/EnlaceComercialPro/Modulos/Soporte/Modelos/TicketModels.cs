/*
 * Request bodies and read items for the support module, all plain settable properties with no
 * shared state and no required call order. The request classes give omitted fields defaults, so a
 * sparse JSON body still binds to usable values. Only two types compute anything. PolizaTicketItem
 * derives the days left until expiry and the remaining hours from its stored dates and hours.
 * TiempoLogItem decides whether a time entry is still running from which of its three timing
 * fields are set.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Soporte.Modelos
{
    /// <summary>
    /// Only Titulo, Descripcion and Prioridad have non-null defaults, so a body with just
    /// IdProspecto still binds with empty text and priority "Normal", while every optional field
    /// stays null.
    /// </summary>
    public class CrearTicketRequest
    {
        public int IdProspecto { get; set; }
        public string Titulo { get; set; } = "";
        public string Descripcion { get; set; } = "";
        public string Prioridad { get; set; } = "Normal";
        public string? AsignadoA { get; set; }
        public string? Producto { get; set; }
        public string? Zona { get; set; }
        public string? LinkSoporteRemoto { get; set; }
        public int? Nivel { get; set; }
        public string? ContactoReporto { get; set; }
        public string? ContactoTelefono { get; set; }
        public string? ContactoCorreo { get; set; }
        public string? Canal { get; set; }
        /// <summary>
        /// Stays null when the body omits it, which is distinct from an empty list sent by the
        /// caller.
        /// </summary>
        public List<int>? TicketsRelacionados { get; set; }
    }

    public class NuevoMensajeRequest
    {
        public string Cuerpo { get; set; } = "";

        /// <summary>
        /// false = visible al cliente (mensaje final)
        /// true = nota interna (solo agentes)
        /// </summary>
        public bool Interno { get; set; } = false;
    }

    public class CambioEstadoRequest
    {
        /// <summary>
        /// NUEVO | EN_PROCESO | EN_ESPERA | RESUELTO | CERRADO
        /// </summary>
        public string Estado { get; set; } = "";
    }

    // ============================================================
    // Typeahead lookup + split ticket dialog
    // ============================================================

    public class ProspectoLookupItem
    {
        public int IdProspecto { get; set; }
        public string Nombre { get; set; } = "";
        public string? Empresa { get; set; }
        public string? Correo { get; set; }
        public string? Telefono { get; set; }
        public string? RFC { get; set; }
        public string? Estatus { get; set; }
        public string? AsignadoA { get; set; }
        public int? BusinessEntityID { get; set; }
    }

    public class PolizaTicketItem
    {
        public int IdPoliza { get; set; }
        public int IdEmpresa { get; set; }
        public string? Nombre { get; set; }
        public string TipoPoliza { get; set; } = "";
        public string? NivelSoporte { get; set; }
        public int? HorasTotales { get; set; }
        public decimal HorasConsumidas { get; set; }
        public DateTime FechaInicio { get; set; }
        public DateTime FechaVencimiento { get; set; }
        public string Estatus { get; set; } = "";
        public decimal? TarifaHoraExtra { get; set; }
        public string? Cobertura { get; set; }

        // Calculados
        public int? DiasParaVencer => (int)(FechaVencimiento - DateTime.Today).TotalDays;
        /// <summary>
        /// With 20 total and 7.5 consumed this gives 12.5. A contract with no HorasTotales gives 0,
        /// and nothing clamps the result, so 22.5 consumed against 20 gives -2.5.
        /// </summary>
        public decimal HorasDisponibles => HorasTotales.HasValue
            ? HorasTotales.Value - HorasConsumidas
            : 0;
    }

    public class LicenciaTicketItem
    {
        public int IdLicencia { get; set; }
        public int? IdEmpresa { get; set; }
        public string Producto { get; set; } = "";
        public string? NumeroSerie { get; set; }
        public string? TipoLicencia { get; set; }
        public int Usuarios { get; set; }
        public DateTime? FechaVencimiento { get; set; }
        public string Estatus { get; set; } = "";
        public string? Notas { get; set; }
    }

    // ============================================================
    // Time Tracker
    // ============================================================

    public class TiempoLogItem
    {
        public int IdLog { get; set; }
        public int IdTicket { get; set; }
        public int IdUsuarioAgente { get; set; }
        public string? AgenteNombre { get; set; }
        public DateTime? InicioUtc { get; set; }
        public DateTime? FinUtc { get; set; }
        public int? MinutosManuales { get; set; }
        public string? Descripcion { get; set; }
        public bool EsFacturable { get; set; }
        public string? TipoActividad { get; set; }
        public DateTime FechaCreacionUtc { get; set; }

        /// <summary>Minutos efectivos: si está corriendo, calcula desde InicioUtc.</summary>
        public int MinutosCalculados { get; set; }

        /// <summary>True si está corriendo en este momento (InicioUtc sin FinUtc ni MinutosManuales).</summary>
        public bool EnCurso => InicioUtc.HasValue && !FinUtc.HasValue && !MinutosManuales.HasValue;
    }

    public class TipoActividadItem
    {
        public string Codigo { get; set; } = "";
        public string Nombre { get; set; } = "";
        public string? Icono { get; set; }
        /// <summary>
        /// Serves as the fallback colour when an activity type supplies none.
        /// </summary>
        public string Color { get; set; } = "#6c757d";
    }

    public class TiempoTotalTicket
    {
        public int MinutosTotal { get; set; }
        public int MinutosFacturables { get; set; }
        public int RegistrosTotal { get; set; }
    }

    public class IniciarCronometroRequest
    {
        /// <summary>
        /// An omitted type binds as "RESOLUCION", the same default as manual entries.
        /// </summary>
        public string Tipo { get; set; } = "RESOLUCION";
        public string? Descripcion { get; set; }
    }

    public class TiempoManualRequest
    {
        public int Minutos { get; set; }
        public string Tipo { get; set; } = "RESOLUCION";
        public string? Descripcion { get; set; }
        /// <summary>
        /// Defaults to true, so manual time counts as billable unless the body sends false.
        /// TiempoLogItem.EsFacturable has no initializer and starts false.
        /// </summary>
        public bool EsFacturable { get; set; } = true;
    }

    // ============================================================
    // Base de Conocimiento
    // ============================================================

    public class KbCategoriaDto
    {
        public int IdCategoria { get; set; }
        public string Nombre { get; set; } = "";
        public string Slug { get; set; } = "";
        public string? Descripcion { get; set; }
        public string? Icono { get; set; }
        /// <summary>
        /// New categories default to order 100 and to active, so a category built without these
        /// values is listed and placed by that number.
        /// </summary>
        public int Orden { get; set; } = 100;
        public bool Activa { get; set; } = true;

        /// <summary>Número de artículos publicados (estado = PUBLICADO).</summary>
        public int ArticulosCount { get; set; }
    }
}
