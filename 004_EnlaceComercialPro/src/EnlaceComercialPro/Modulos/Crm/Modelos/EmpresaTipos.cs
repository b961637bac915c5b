namespace EnlaceComercialPro.Modulos.Crm.Modelos;

/// <summary>Company status values the company list filters on (written from ContratosController; the list compares upper case).</summary>
public static class EmpresaTipos
{
    public const string Cliente = "CLIENTE";
}
