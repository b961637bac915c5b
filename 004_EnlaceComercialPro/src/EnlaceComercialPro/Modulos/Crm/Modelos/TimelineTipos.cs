namespace EnlaceComercialPro.Modulos.Crm.Modelos;

/// <summary>Event kinds of a company's timeline that the code adds itself (written from EmpresasController).</summary>
public static class TimelineTipos
{
    public const string Factura = "Factura";
}
