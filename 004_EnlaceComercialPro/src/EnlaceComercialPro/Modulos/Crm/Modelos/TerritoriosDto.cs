/*
 * Holds sales territory data: Territorio carries a stored territory and TerritorioReq the same
 * fields as sent in a request, differing only in that its id may be null.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class Territorio
{
    public int IdTerritorio { get; set; }
    public string Nombre { get; set; } = "";
    public string? Descripcion { get; set; }
    /// <summary>
    /// States, cities and postal codes are each held as one free string, and nothing here checks
    /// their format.
    /// </summary>
    public string? Estados { get; set; }
    public string? Ciudades { get; set; }
    public string? CodigosPostales { get; set; }
    public string UsuarioPrimario { get; set; } = "";
    public string? UsuariosSecundarios { get; set; }
    public bool Activo { get; set; } = true;
}

public class TerritorioReq
{
    public int? IdTerritorio { get; set; }
    public string Nombre { get; set; } = "";
    public string? Descripcion { get; set; }

    public string? Estados { get; set; }

    public string? Ciudades { get; set; }

    public string? CodigosPostales { get; set; }

    public string UsuarioPrimario { get; set; } = "";

    public string? UsuariosSecundarios { get; set; }

    public bool Activo { get; set; } = true;
}
