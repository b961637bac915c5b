namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Limits AyudaCatalogo.ClaveValida checks a help key against (written from its caller).</summary>
public static class ReglasValidacionAyudaUsuario
{
    public const int TamanoMaximoClave = 64;
}
