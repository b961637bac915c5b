/*
 * Constants and messages of the driver-app access (AccesoAppChofer). Written from their caller:
 * the role and the status value are the ones AppChoferDatos's SQL uses.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class AppChoferColumnas
{
    public const string RolOperador = "AppChofer";
    public const int ActivoSi = 1;
    public const int NombreMax = 100;
    public const string PrefijoBloqueo = "AppChofer:";
    public const int BloqueoTimeoutMs = 10_000;
}

public static class AppChoferMensajes
{
    /// <summary>The driver signs in to the app with the bare phone number (ReglasMovilAuth.PareceTelefono).</summary>
    public const string ConstPrefijoUser = "";
    public const string TelefonoRequerido = "El teléfono del operador es obligatorio (al menos 8 dígitos).";
    public const string ConflictoUsuario = "Ese teléfono ya pertenece a un usuario que no es de la App de Choferes.";
    public const string MsgConcesionActualizada = "Acceso a la App de Choferes concedido.";
    public const string BitacoraConcesionAct = "AppChofer_Conceder";
    public const string BitacoraConcesionRev = "AppChofer_Revocar";
    public const string BitacoraOperador = "Operador";
    public const string BitacoraEmpresa = "Empresa";
}
