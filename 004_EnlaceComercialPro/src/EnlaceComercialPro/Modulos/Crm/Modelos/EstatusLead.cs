namespace EnlaceComercialPro.Modulos.Crm.Modelos;

/// <summary>Lead statuses named in code (a new lead starts as Nuevo).</summary>
public enum EstatusLead
{
    Nuevo,
}
