/*
 * Written from its caller, the SynoBex ConexionMovilController: the phone pairing code, joined to
 * the module's one-time codes in ConexionMovil. The caller's second argument (the mail key) is not
 * an app-download ticket, so the code carries none.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ConexionCodigo
{
    public static string GenerarPublico(string? usuario, string? clave) => ConexionMovil.Emitir(usuario ?? "", null!);

    public static ConexionMovil.Codigo? Decodificar(string? c) => ConexionMovil.Leer(c ?? "");

    public static bool ParaConexion(ConexionMovil.Codigo? conex) => conex?.Usuario != null;
}
