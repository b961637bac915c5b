/*
 * The central-database checks ExpedientesAppTrabajadorController makes: whether the worker-app
 * account management is there, and its audit entry. Both join AppEmpleadoDatos.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class ControlAccesoDatos
{
    public static Task<bool> GestionDisponibleAsync(IDbConnection central) => AppEmpleadoDatos.DisponibleAsync(central);

    public static Task RegistrarBitacoraAsync(IDbConnection central, string usuario, string accion, string detalle, string? ip)
        => AppEmpleadoDatos.AuditarAsync(central, usuario, accion, detalle, ip ?? "");
}
