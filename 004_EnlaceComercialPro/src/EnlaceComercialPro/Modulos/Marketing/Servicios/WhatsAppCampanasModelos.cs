/*
 * Defines the data shapes for template-based WhatsApp campaigns. A campaign holds a template name,
 * a language, ordered parameters and a segment filter. A segment preview counts recipients and how
 * many have a phone number. A send result reports sent, failed, suppressed and remaining counts,
 * and whether the send was queued instead of run.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

public class WaParam
{
	/// <summary>
	/// New parameters default to the "literal" type with an empty value.
	/// </summary>
	public string Tipo { get; set; } = "literal";
	public string Valor { get; set; } = "";
}

public class WaCampanaDto
{
	public int IdCampana { get; set; }
	public string Nombre { get; set; } = "";
	public string Plantilla { get; set; } = "";
	public string Idioma { get; set; } = "es_MX";
	public List<WaParam> Params { get; set; } = new();
	public FiltroSegmento Filtro { get; set; } = new();
	public string Estado { get; set; }
}

public class WaCampanaListItem
{
	public int IdCampana { get; set; }
	public string Nombre { get; set; } = "";
	public string PlantillaWa { get; set; } = "";
	public string Estado { get; set; } = "";
	public DateTime FechaCreacion { get; set; }
	public DateTime? FechaEnvio { get; set; }
	public int TotalEnviados { get; set; }
}

public class WaSegmentoPreview
{
	public int Total { get; set; }
	public int ConTelefono { get; set; }
	/// <summary>
	/// The sample rows are untyped objects, so their shape depends on whatever code fills them.
	/// </summary>
	public List<object> Muestra { get; set; } = new();
}

public class EnvioWaCampanaResult
{
	public bool Ok { get; set; }
	public string Error { get; set; }
	public int Enviados { get; set; }
	public int Fallidos { get; set; }
	public int Suprimidos { get; set; }
	public int Restantes { get; set; }
	/// <summary>
	/// Set when the campaign was queued for later processing instead of being sent immediately.
	/// </summary>
	public bool Encolada { get; set; }
}

public class WaCampanaReporte
{
	public int Intentos { get; set; }
	public int Enviados { get; set; }
	public int Fallidos { get; set; }
}
