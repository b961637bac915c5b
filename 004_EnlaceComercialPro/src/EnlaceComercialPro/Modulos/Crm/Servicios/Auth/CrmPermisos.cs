namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>Entries of the comma-separated "Permisos" claim that the CRM policies accept (written from their callers).</summary>
public static class CrmPermisos
{
    public const string ModuloCrm = "ModuloCrm";
    public const string ModuloPostVenta = "ModuloPostVenta";
    public const string Documentos = "Documentos";
    public const string Administracion = "Administracion";
    public const string Configuracion = "Configuracion";
}
