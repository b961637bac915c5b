/*
 * Help topics keyed by module and sorted by Orden. Their text fields default to empty. The row
 * type adds an Id, an active flag and a modification date.
 */
using System;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public class AyudaTema
{
    public string ClaveModulo { get; set; } = "";
    public string Titulo { get; set; } = "";
    public string ContenidoMD { get; set; } = "";
    public int Orden { get; set; }
}

public class AyudaFila : AyudaTema
{
    public int Id { get; set; }
    public bool Activo { get; set; }
    public DateTime FechaModificacion { get; set; }
}
