/*
 * Static Dapper helpers that read the shift catalogue dbo.catalogoDeTurnos and maintain shift
 * periods in dbo.turnos, where an open period has a null fechaFin. Every writer passes its
 * optional transaction to the query, so a caller can chain a lookup, a catalogue insert and a
 * period change as one unit. Catalogue lookups consider only rows whose estatus is 2 or null.
 * AbrirPeriodoAltaAsync closes the open period on the day before the new start, but only when that
 * period began before the new start. For example, a period opened on day 3 followed by a new
 * start on day 10 ends on day 9, and a new open period begins on day 10. The insert is skipped
 * when an open period with that start already exists, and the check takes UPDLOCK and HOLDLOCK.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>Lecturas y escrituras de la asignación de turnos (dbo.catalogoDeTurnos / turnos).</summary>
public static class TurnosAsignacionDatos
{
    /// <summary>
    /// Returns the id and nombre of every catalogue row whose estatus is 2 or null, ordered by
    /// name; it runs outside any transaction.
    /// </summary>
    public static Task<IEnumerable<dynamic>> ActivosAsync(IDbConnection db)
        => db.QueryAsync("SELECT id, nombre FROM dbo.catalogoDeTurnos WITH (NOLOCK) WHERE ISNULL(estatus,2)=2 ORDER BY nombre;");

    /// <summary>
    /// Yields null when the id is missing or its estatus is neither 2 nor null, so a null result
    /// tells the caller the shift can't be used.
    /// </summary>
    public static Task<string?> NombreActivoAsync(IDbConnection db, IDbTransaction? tx, int turno)
        => db.ExecuteScalarAsync<string?>(
            "SELECT nombre FROM dbo.catalogoDeTurnos WITH (NOLOCK) WHERE id = @t AND ISNULL(estatus,2)=2;", new { t = turno }, tx);

    /// <summary>Cierra el periodo abierto previo y abre el nuevo.</summary>
    public static Task<int> AbrirPeriodoAltaAsync(IDbConnection db, IDbTransaction? tx, int id, int turno, DateTime fecha, string usuario)
        => db.ExecuteAsync(@"
UPDATE dbo.turnos SET fechaFin = DATEADD(day,-1, @f), modifico=@u, fechaUltimaModif=GETDATE()
WHERE id=@id AND fechaFin IS NULL AND @f > fechaInicio;
INSERT INTO dbo.turnos (id, turno, fechaInicio, fechaFin, modifico, fechaUltimaModif, usuarioEnlace)
SELECT @id, @t, @f, NULL, @u, GETDATE(), 2 WHERE NOT EXISTS (SELECT 1 FROM dbo.turnos WITH (UPDLOCK,HOLDLOCK) WHERE id=@id AND fechaFin IS NULL AND fechaInicio=@f);",
            new { id, t = turno, f = fecha, u = usuario }, tx);

    public static async Task<int> PorCentroYNombreAsync(IDbConnection db, IDbTransaction? tx, int centro, string nombre) =>
        (await db.ExecuteScalarAsync<int?>(
            "SELECT TOP 1 id FROM dbo.catalogoDeTurnos WITH (NOLOCK) WHERE idCentroCosto=@c AND LTRIM(RTRIM(ISNULL(nombre,'')))=@n AND ISNULL(estatus,2)=2 ORDER BY id;",
            new { c = centro, n = nombre }, tx)).GetValueOrDefault();

    /// <summary>
    /// Zeroes the hours, bonus and tolerance figures and uses entrada and salida as both the normal
    /// and the tolerance window. Sunday times are set to '00:00' and dias goes into tipoTurno.
    /// SCOPE_IDENTITY in the same batch returns the new id.
    /// </summary>
    public static Task<int> CrearAsync(IDbConnection db, IDbTransaction? tx, string nombre, int centro, TimeSpan entrada, TimeSpan salida, int comidaMin, string dias, string usuario)
        => db.ExecuteScalarAsync<int>(@"
INSERT INTO dbo.catalogoDeTurnos (nombre,idCentroCosto,horasJornada,horasTrabajables,tiempoComida,horasTiempoExtraSencillo,horasTiempoExtraDoble,porcentajeBonoAsistencia,idTablaCalcularISR,normalIni,normalFin,normalIniDomingo,normalFinDomingo,toleraTarde,toleraTempranoVal,toleraIni,toleraFin,toleraIniDomingo,toleraFinDomingo,fechaUltimaModif,modifico,usuarioEnlace,tipoTurno,estatus)
VALUES (@n,@c,0,0,@co,0,0,0,0,@e,@s,'00:00','00:00',0,0,@e,@s,0,0,GETDATE(),@u,2,@d,2); SELECT CAST(SCOPE_IDENTITY() AS INT);",
            new { n = nombre, c = centro, e = entrada, s = salida, co = comidaMin, d = dias, u = usuario }, tx);

    /// <summary>
    /// Counts every period for the id, closed ones included.
    /// </summary>
    public static Task<int> ContarPeriodosAsync(IDbConnection db, IDbTransaction? tx, int id)
        => db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.turnos WITH (NOLOCK) WHERE id=@id;", new { id }, tx);

    /// <summary>
    /// Inserts exactly the given period, without closing an open one and without the duplicate
    /// check of the alta path; a null fin leaves the period open.
    /// </summary>
    public static Task<int> InsertarPeriodoBritevexAsync(IDbConnection db, IDbTransaction? tx, int id, int turno, DateTime inicio, DateTime? fin, string usuario)
        => db.ExecuteAsync(
            @"INSERT INTO dbo.turnos (id, turno, fechaInicio, fechaFin, modifico, fechaUltimaModif, usuarioEnlace)
              VALUES (@id, @tid, @ini, @fin, @u, GETDATE(), 2);",
            new { id, tid = turno, ini = inicio, fin, u = usuario }, tx);
}
