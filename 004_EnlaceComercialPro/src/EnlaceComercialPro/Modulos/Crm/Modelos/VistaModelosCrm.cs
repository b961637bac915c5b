/*
 * Plain data classes for the CRM module, with no behavior beyond default values and one computed
 * property. They carry values between the code that fills them and the code that renders or
 * receives them. Collections start as empty lists and strings as empty text or fixed defaults, so
 * a new object can be iterated without null checks. The exception is any property initialized with
 * null!, which the filler must set. The classes are linked only by nesting: the cockpit holds
 * factor and alert lists, the seller forecast holds monthly buckets, and the customer view holds
 * contacts and contracts.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>Contacto de una Empresa — soporta multi-contacto con cargos.</summary>
    public class ContactoEmpresa
    {
        public int IdContacto { get; set; }
        public int? IdEmpresa { get; set; }
        public string Nombre { get; set; } = "";
        public string? Puesto { get; set; }
        public string? Correo { get; set; }
        public string? Telefono { get; set; }
        /// <summary>
        /// Nothing in this class limits a company to one primary contact, so several entries in a
        /// list may be true.
        /// </summary>
        public bool EsPrincipal { get; set; }
    }

    /// <summary>Vista 360° de empresa — todo lo del cliente en un DTO.</summary>
    public class EmpresaVista360
    {
        /// <summary>
        /// null! suppresses the nullable warning, but the value is still null until assigned, so
        /// whoever builds the view must set it before it is read.
        /// </summary>
        public Empresa Empresa { get; set; } = null!;
        public List<ContactoEmpresa> Contactos { get; set; } = new();
        public int CotizacionesActivas { get; set; }
        public decimal ValorCotizacionesActivas { get; set; }
        public int LicenciasActivas { get; set; }
        public int PolizasActivas { get; set; }
        public int TicketsAbiertos { get; set; }
        public int HealthScore { get; set; }
        public List<Contrato> Contratos { get; set; } = new();
        public string? Territorio { get; set; }       // colonia del domicilio fiscal
        public string? TerritorioDueno { get; set; }  // vendedor asignado a ese territorio
    }

    /// <summary>Cockpit operativo del vendedor: score del día + top 5 acciones sugeridas.</summary>
    public class CockpitDto
    {
        public int Score { get; set; }                     // 0..100
        public string Nivel { get; set; } = "Atento";      // "🎯 Excelente" | "🚀 Bueno" | "⚠️ A-tiempo" | "🔴 Crítico"
        /// <summary>
        /// Factors and attention alerts start as empty lists, so a cockpit with no data still
        /// yields empty collections instead of nulls.
        /// </summary>
        public List<CockpitFactor> Factores { get; set; } = new();
        public List<CockpitAlerta> Atencion { get; set; } = new();
    }
    public class CockpitFactor
    {
        public string Etiqueta { get; set; } = "";
        public int Puntos { get; set; }
        public string? Detalle { get; set; }
    }
    /// <summary>Una fila de la lista de Atención — ahora con contexto de cross-sell.</summary>
    public class CockpitAlerta
    {
        public string Severidad { get; set; } = "🔵";       // 🔴 caliente, 🟡 a-tiempo, 🔵 info
        public string Icono { get; set; } = "❗";
        public string Texto { get; set; } = "";
        public string Accion { get; set; } = "Ver";          // "Cotizar", "Llamar", "Order", etc.
        public string? Url { get; set; }
        // Cross-sell context (null si la alerta no es de producto)
        public int? IdLicencia { get; set; }                 // para sugerir producto distinto via catalogo_mapeo
        public string? Producto { get; set; }
        public decimal? Precio { get; set; }
    }

    /// <summary>Rentabilidad del cliente / prospecto — MRR + ARR + indicadores operativos.</summary>
    public class ValorClienteDto
    {
        public decimal Mrr { get; set; }                  // Monthly Recurring Revenue (ARR/12)
        /// <summary>
        /// Has no setter and is computed from Mrr on every read, so it cannot be assigned directly;
        /// for example, Mrr 1250 gives Arr 15000.
        /// </summary>
        public decimal Arr => Mrr * 12m;                  // Annual Recurring Revenue
        public int LicenciasVigentes { get; set; }
        public int PolizasVigentes { get; set; }
        public decimal RenovacionValor90 { get; set; }    // suma de renovaciones próximas 90d
        public DateTime? ClienteDesde { get; set; }

        // Indicadores fiscales/cobranza
        public bool FiscalVinculado { get; set; }          // si el prospecto auto-creó y EmpresaID queda null, los libros salen vacíos
        public decimal SaldoPorCobrar { get; set; }        // PaidStatus != paid — dinero del cliente que TE DEBEN pagar
        public decimal Facturado12m { get; set; }          // suma Total CFDIs últimos 12m
        public int TotalFacturas { get; set; }
    }

    /// <summary>Score 0-100 con razones para un prospecto.</summary>
    public class LeadScoreDto
    {
        public int IdProspecto { get; set; }
        public int Score { get; set; }
        /// <summary>
        /// Defaults to the cold category, so a score that was never categorized reads as cold.
        /// </summary>
        public string Categoria { get; set; } = "🧊 Frío";     // 🔥 Caliente / 🌡 Tibio / 🧊 Frío
        public List<string> Razones { get; set; } = new();
    }

    /// <summary>Regla de routing leads. Primera regla activa que matchea gana la asignación.</summary>
    public class RoutingReglaDto
    {
        public int IdRegla { get; set; }
        public string Nombre { get; set; } = "";
        public string? Origen { get; set; }
        public string? Estado { get; set; }
        public int? IdTerritorio { get; set; }
        public int? ScoreMin { get; set; }
        public string TipoAsignacion { get; set; } = "RoundRobin";
        /// <summary>
        /// The class does not link this value to TipoAsignacion; it can be null whatever assignment
        /// type is set.
        /// </summary>
        public string? UsuarioFijo { get; set; }
        public bool Activa { get; set; } = true;
        /// <summary>
        /// A rule built without values is active, uses round-robin assignment and has Orden 100.
        /// </summary>
        public int Orden { get; set; } = 100;
    }

    /// <summary>Una transición de etapa en el historial Kanban.</summary>
    public class EtapaHistorialDto
    {
        public int IdHist { get; set; }
        public int IdProspecto { get; set; }
        public string? EtapaAnterior { get; set; }
        public string EtapaNueva { get; set; } = "";
        public string? Usuario { get; set; }
        /// <summary>
        /// Both this and EtapaAnterior are nullable, so a history row can record a stage change
        /// with no previous stage and no days spent in one.
        /// </summary>
        public int? DiasEnEtapaAnterior { get; set; }
        public DateTime Fecha { get; set; }
    }

    /// <summary>Un bucket de forecast por mes — suma de oportunidades con cierre esperado en ese mes.</summary>
    public class ForecastBucketDto
    {
        public string Mes { get; set; } = "";
        public decimal MontoBruto { get; set; }
        /// <summary>
        /// Stored next to MontoBruto so a month carries both the raw and the weighted sum; the code
        /// that fills the bucket decides how each is weighted.
        /// </summary>
        public decimal MontoPonderado { get; set; }
        public int Oportunidades { get; set; }
    }

    /// <summary>Forecast por vendedor con breakdown mensual.</summary>
    public class ForecastVendedorDto
    {
        public string? Usuario { get; set; }
        public decimal TotalPonderado { get; set; }
        public decimal TotalBruto { get; set; }
        public int Oportunidades { get; set; }
        /// <summary>
        /// The totals above are stored values, not computed from these buckets, so the filler must
        /// keep them consistent with the monthly list.
        /// </summary>
        public List<ForecastBucketDto> PorMes { get; set; } = new();
    }

    /// <summary>Bulk action: lista de ProspectoIDs + acción a ejecutar.</summary>
    public class BulkAccionReq
    {
        /// <summary>
        /// Starts empty; the three action fields are independent nullables, so one request can
        /// carry no action, one, or several for the same ids.
        /// </summary>
        public List<int> Ids { get; set; } = new();
        public string? NuevoEstatus { get; set; }            // bulk status-change
        public string? AsignarA { get; set; }                // bulk asignar
        public string? AgregarNota { get; set; }             // bulk seg
    }
}
