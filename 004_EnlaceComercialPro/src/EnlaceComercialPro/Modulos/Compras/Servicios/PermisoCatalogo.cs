namespace EnlaceComercialPro.Modulos.Compras;

/// <summary>Claves de permiso de las pantallas de Compras.</summary>
public static class PermisoCatalogo
{
    public const string ComprasFlujo = "ComprasFlujo";
    public const string ComprasFlujoAdmin = "ComprasFlujo.Admin";
}
