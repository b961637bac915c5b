/*
 * The program's own event log for failures that an action reports and swallows: one trace line,
 * information when it went well, warning when not. Written from its callers.
 */
using System.Diagnostics;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class BitacoraSistemaServicio
{
    public static void Registrar(bool exito, string mensaje)
    {
        if (exito) Trace.TraceInformation(mensaje);
        else Trace.TraceWarning(mensaje);
    }
}
