namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>Claves del tipo de unidad que usa el cotizador (las de FletesController.Vehiculos).</summary>
public static class ClavesTipoUnidadTms
{
    /// <summary>Tractor con semirremolque, 3 ejes + 2 ejes: la unidad estándar de la lista.</summary>
    public const int TractorSencillo = 9;
}
