// Written from its caller (ReglasEmpresaActiva.RechazoCambioFisico). The master user's name is not in the
// source: it is held as a hidden value, compile-only "".
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ReglasClaveMaestra
{
    public const string UsuarioMaestro = "";
}
