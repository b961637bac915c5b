using System.Collections.Generic;

namespace EnlaceComercialPro.Services
{
    /// <summary>Un nodo (página) dentro de un subgrupo del catálogo jerárquico.</summary>
    public sealed record PermPagina(string Etiqueta, string Token, string? Ayuda = null, string? Padre = null, bool SinEfecto = false);

    /// <summary>Subgrupo visual dentro de una sección del catálogo.</summary>
    public sealed record PermSubgrupo(string Titulo, IReadOnlyList<PermPagina> Paginas);

    /// <summary>Permiso o agrupador de permisos (conjuntos, sin página).</summary>
    public sealed record PermCompleto(string Token, string Etiqueta, string[] Implica);

    /// <summary>Sección del catálogo: contiene subgrupos de páginas y una lista de permisos completos.</summary>
    public sealed record PermSeccion(string Clave, string Titulo, string Icono, string Descripcion,
        IReadOnlyList<PermSubgrupo> Subgrupos, IReadOnlyList<PermCompleto>? Completos = null);
}
