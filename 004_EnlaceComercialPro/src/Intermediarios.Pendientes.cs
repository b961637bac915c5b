/*
 * Members of Intermediarios moved out of Intermediarios.cs: their targets are not in the build yet (see README).
 * This file stays on the exclusion list until they are.
 */
internal static partial class Intermediarios
{
    internal static bool MismaFuncion(EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.Funcion izquierda, EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.Funcion derecha, int selector)
    {
        // True when both worker-app function values are equal under their type's == operator.
        return izquierda == derecha;
    }

    internal static bool MismoResultado(EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.Resultado izquierda, EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.Resultado derecha, int selector)
    {
        // True when both worker-app result values are equal under their type's == operator.
        return izquierda == derecha;
    }

    /// <summary>
    /// Synchronizes the company logo over a SqlConnection the caller created and still owns,
    /// writing its log output to logger.
    /// </summary>
    internal static System.Threading.Tasks.Task SincronizarLogoAsync(Microsoft.Data.SqlClient.SqlConnection conexion, Microsoft.Extensions.Logging.ILogger logger, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.LogoEmpresaBritevex.SincronizarAsync(conexion, logger);
    }

    internal static string Mensaje(int usados, int cupo, int selector)
    {
        // Formats a message from usados and cupo. Selector 1 uses the bank statement success text
        // and any other value uses the worker-app quota text, with both numbers passed unchanged.
        switch (selector)
        {
            case 1:
                return EnlaceComercialPro.Modulos.Finanzas.Servicios.EstadoBancoReglas.MensajeExito(usados, cupo);
            default:
                return EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.MensajeCupo(usados, cupo);
        }
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<string, bool>> FuncionesAppAsync(System.Data.IDbConnection conexion, int selector)
    {
        // Reads which worker-app functions are switched on, as a map from name to flag.
        return EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.FuncionesAsync(conexion);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, string, byte[], byte[], string>> LeerFielAsync(string conexion, Microsoft.Extensions.Logging.ILogger logger, int selector)
    {
        // Reads the FIEL data from the database as a flag, two strings, two byte arrays and a
        // final string, logging through logger.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.LeerFielAsync(conexion, logger);
    }

    internal static System.ValueTuple<string, System.Nullable<System.DateTime>, int[], System.Nullable<int>, System.Nullable<int>> InterpretarArchivoIdse(string texto, int selector)
    {
        // Parses the text of an IDSE file into a string, an optional date, an int array and two
        // optional ints.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.InterpretarArchivo(texto);
    }

    internal static System.Func<string, string> ConexionFiel(int selector)
    {
        // Returns ConexionFiel itself as a delegate, not the result of calling it, so the caller
        // invokes it later with a string.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.ConexionFiel;
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.EmisionIdseResultado>>> DescargarEmisionesAsync(string conexion, Microsoft.Extensions.Logging.ILogger logger, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Downloads IDSE emissions and returns a flag, a message and the result list. That list is
        // what GuardarEmisionesAsync and ResumirEmisiones take.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.DescargarAsync(conexion, logger, cancelacion);
    }

    internal static System.Threading.Tasks.Task GuardarEmisionesAsync(string conexion, string registroPatronal, string carpeta, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.EmisionIdseResultado> resultados, string usuario, string origen, Microsoft.Extensions.Logging.ILogger logger, int selector)
    {
        // Saves downloaded emission results for registroPatronal under carpeta, recording usuario
        // and origen.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.GuardarAsync(conexion, registroPatronal, carpeta, resultados, usuario, origen, logger);
    }

    internal static string ResumirEmisiones(System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.EmisionIdseResultado> resultados, int selector)
    {
        // Condenses an emission result list into one text.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.ResumirResultados(resultados);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.LoteIdseResultado>, int, int>> DescargarLotesAsync(string conexion, Microsoft.Extensions.Logging.ILogger logger, int dias, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Downloads IDSE batches, passing dias through. It returns a flag, a message, the batch
        // list and two counts, and the list can go to GuardarLotesAsync.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.DescargarLotesAsync(conexion, logger, dias, cancelacion);
    }

    internal static System.Threading.Tasks.Task<int> GuardarLotesAsync(string conexion, string registroPatronal, string carpeta, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.LoteIdseResultado> lotes, string usuario, int selector)
    {
        // Saves the batch list for registroPatronal under carpeta and returns the int the service
        // reports.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.GuardarLotesAsync(conexion, registroPatronal, carpeta, lotes, usuario);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, int, int>> DescargarYGuardarLotesAsync(string conexion, string registroPatronal, string carpeta, string usuario, string origen, Microsoft.Extensions.Logging.ILogger logger, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Downloads and saves batches in one call, taking the registro, folder and audit fields
        // that DescargarLotesAsync and GuardarLotesAsync otherwise take separately.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseLotesTareas.DescargarYGuardarAsync(conexion, registroPatronal, carpeta, usuario, origen, logger, cancelacion);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.EmisionIdseResultado>>> DescargarYGuardarEmisionesAsync(string conexion, string registroPatronal, string carpeta, string usuario, string origen, Microsoft.Extensions.Logging.ILogger logger, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Downloads and saves emissions in one call, the combined form of DescargarEmisionesAsync
        // followed by GuardarEmisionesAsync.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionTareas.DescargarYGuardarAsync(conexion, registroPatronal, carpeta, usuario, origen, logger, cancelacion);
    }
}
