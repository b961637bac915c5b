/*
 * Carries the name of the payroll database whose connection was refused, so a handler can look up
 * that window.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Se lanza al pedir la conexión de una base de nómina que está en ventana de mantenimiento.</summary>
public sealed class NominaEnMantenimientoException : InvalidOperationException
{
    public string Db { get; }

    public NominaEnMantenimientoException(string db) : base("")
    {
        Db = db;
    }
}
