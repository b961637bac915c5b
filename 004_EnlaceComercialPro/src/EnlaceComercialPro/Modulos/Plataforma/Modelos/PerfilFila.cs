/*
 * Holds one role profile for JSON storage, each property bound to a fixed JSON name.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

using System.Text.Json.Serialization;

/// <summary>
/// Fila de perfil (rol) serializada en JSON.
/// <c>EsInterno</c> es el cerrojo: el Admin NO puede verlo ni otorgarlo.
/// </summary>
public sealed class PerfilFila
{
    /// <summary>
    /// Strings start empty, so a property the JSON omits stays empty rather than null.
    /// </summary>
    [JsonPropertyName("Nombre")]      public string  Nombre      { get; set; } = "";
    [JsonPropertyName("Descripcion")] public string  Descripcion { get; set; } = "";
    [JsonPropertyName("Permisos")]    public string  Permisos    { get; set; } = "";
    [JsonPropertyName("ModuloInicio")]public string  ModuloInicio{ get; set; } = "";
    [JsonPropertyName("Activo")]      public bool    Activo      { get; set; }
    [JsonPropertyName("EsSistema")]   public bool    EsSistema   { get; set; }
    /// <summary>
    /// Nullable: an absent EsInterno stays null, unlike Activo and EsSistema, which default to
    /// false.
    /// </summary>
    [JsonPropertyName("EsInterno")]   public bool?   EsInterno   { get; set; }
}
