namespace EnlaceComercialPro.Services.Maestra;

/// <summary>Valores de la columna Estado de dbo.MaestraEmpresas.</summary>
public static class EstadoAutoridadEmpresas
{
    public const string Activa = "Activa";
}
