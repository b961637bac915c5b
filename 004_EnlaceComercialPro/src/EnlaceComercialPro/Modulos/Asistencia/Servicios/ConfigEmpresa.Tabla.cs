/*
 * The table check of ConfigEmpresa, written from its call in the time endpoint (SynoBex
 * AsistenciaController.Hora.cs): whether dbo.ConfigEmpresa exists, through the platform's schema reader.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class ConfigEmpresa
{
    public static Task<bool> TablaExisteAsync(IDbConnection db, IDbTransaction? tx) => db.ExisteTablaAsync("dbo.ConfigEmpresa", tx);
}
