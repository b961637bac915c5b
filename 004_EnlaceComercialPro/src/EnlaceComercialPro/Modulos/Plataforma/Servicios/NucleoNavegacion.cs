namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Navigation values AyudaCatalogo uses (written from its caller): the help key of a blank menu.</summary>
public static class NucleoNavegacion
{
    public const string MenuDesconocido = "Desconocido";
}
