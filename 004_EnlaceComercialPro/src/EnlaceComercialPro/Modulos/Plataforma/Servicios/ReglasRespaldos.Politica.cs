/*
 * The rest of ReglasRespaldos as RespaldosServicio calls it, written from its callers: the policy
 * keys are the ECP_Configuracion keys ScheduledBackupService reads (BACKUP_*) and the offsite switch
 * RespaldoOffsiteServicio stores (respaldo_offsite_activo); the accounting and BriteVex-format keys
 * appear in no file, their names are chosen. RutaSegura is ValidarRuta, DetallePolitica is
 * DetalleAjuste, and EsDireccionLocal admits loopback and private/link-local networks only.
 */
using System.Net;
using System.Net.Sockets;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class ReglasRespaldos
{
    public const string PrmHabilitado = "BACKUP_ENABLED";
    public const string PrmHora = "BACKUP_TIME";
    public const string PrmDestino = "BACKUP_PATH";
    public const string PrmRetencion = "BACKUP_RETENTION";
    public const string PrmListaBases = "BACKUP_DBS";
    public const string PrmIncluirContabilidad = "BACKUP_INCLUIR_CONTABILIDAD";
    public const string PrmFormatoBritevex = "BACKUP_FORMATO_BRITEVEX";
    public const string PrmOffsiteHabilitado = "respaldo_offsite_activo";

    public static string? RutaSegura(string ruta, IEnumerable<string> prohibidas, Func<string, string?> revisarHostRed)
        => ValidarRuta(ruta, prohibidas, revisarHostRed);

    public static string DetallePolitica(bool activo, string? hora, string? ruta, int retencion, int bases, bool contabilidad, bool formatoBritevex)
        => DetalleAjuste(activo, hora, ruta, retencion, bases, contabilidad, formatoBritevex);

    public static bool EsDireccionLocal(IPAddress ip)
    {
        if (IPAddress.IsLoopback(ip)) return true;
        if (ip.AddressFamily == AddressFamily.InterNetworkV6)
            return ip.IsIPv6LinkLocal || ip.IsIPv6SiteLocal || (ip.GetAddressBytes()[0] & 0xFE) == 0xFC;
        var b = ip.GetAddressBytes();
        return b[0] == 10
            || (b[0] == 172 && b[1] >= 16 && b[1] <= 31)
            || (b[0] == 192 && b[1] == 168)
            || (b[0] == 169 && b[1] == 254);
    }
}
