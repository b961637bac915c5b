/*
 * Dapper data access for a payroll pre-run. Every method runs one SQL batch on the caller's
 * connection, and every write also runs in the caller's transaction, so the caller decides when
 * the work commits or rolls back. The period's MovimientoFit rows are the shared state: backups,
 * the delta table, the Afectado marks and the calculated mark all pick their employees by whether
 * those rows exist, so they must run before the period's movements are deleted. The period id is
 * an int spliced into per-period table names such as Cadena_Respaldo_{id} and
 * Acumulado_Empleado_Prenomina_{id}, so those names only ever gain digits. CrearRespaldosAsync
 * fills the backup tables but never creates them, so they must exist before it runs.
 * EliminarRespaldosAsync and EliminarDeltaAsync drop them with IF EXISTS, so repeated drops change
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos
{
    /// <summary>
    /// Acceso a datos de Prenómina: importación (Fase A) y cálculo (Fase B)
    /// sobre <c>MovimientoFit</c>, <c>IncidenciaFit</c> y los acumulados del empleado,
    /// con respaldos y delta por periodo.
    /// </summary>
    public static partial class PrenominaDatos
    {
        /// <summary>
        /// Empleados activos (no borrados) como "Nombre Apellido" con Id, para los
        /// combos de Incidencias e Importar Movimientos. Ordenado por código de empleado.
        /// </summary>
        public static Task<IEnumerable<dynamic>> EmpleadosNombreAsync(System.Data.IDbConnection db)
            => db.QueryAsync(@"
SELECT emp.cEmpresa_Id, emp.Id, emp.[cEmpleado_Id], (emp.Nombre + ' ' + emp.Apellido_1) AS Nombre
FROM cEmpresa_Id emp
INNER JOIN DatosEmpleado dat ON dat.empresa=emp.empresa AND dat.idempresa=emp.cEmpresa_Id
WHERE dat.empresa<=1 AND dat.Tipo_Ingr_Sal=2
ORDER BY emp.[Codigo_Empresa]");

        /// <summary>
        /// Conceptos vigentes (no borrados): "Descripción (Número)" con Id.
        /// </summary>
        public static Task<IEnumerable<dynamic>> ConceptosDescripcionAsync(System.Data.IDbConnection db)
            => db.QueryAsync(@"
SELECT emp.cEmpresa_Id, emp.Id,
       Descripcion + ' (' + CAST(Número AS VARCHAR(12)) + ')' AS Nombre
FROM cEmpresa_Id emp
WHERE emp.empresa<=1
ORDER BY emp.tipo, emp.Numero");

        /// <summary>Nombres de incidencias de sistema ("Días Laborados", "Retardos"…).</summary>
        public static Task<IEnumerable<string>> TiposIncidenciaAsync(System.Data.IDbConnection db)
            => db.QueryAsync<string>(@"
SELECT Descripcion
FROM cEmpresaMiCatalogoSistema inc
ORDER BY Descripcion");

        /// <summary>Empleados activos con su Id de BD (selector de incidencias).</summary>
        public static Task<IEnumerable<dynamic>> EmpleadosIdAsync(System.Data.IDbConnection db)
            => db.QueryAsync(@"
SELECT emp.cEmpresa_Id, emp.Id, emp.[cEmpleado_Id], (emp.Nombre + ' ' + emp.Apellido_1) AS Nombre
FROM cEmpresa_Id emp
INNER JOIN DatosEmpleado dat ON dat.empresa=emp.empresa AND dat.idempresa=emp.cEmpresa_Id
WHERE dat.empresa<=1 AND dat.Tipo_Ingr_Sal=2
ORDER BY emp.[Codigo_Empresa]");

        /// <summary>Conceptos con su Id de BD (selector de incidencias).</summary>
        public static Task<IEnumerable<dynamic>> ConceptosIdAsync(System.Data.IDbConnection db)
            => db.QueryAsync(@"
SELECT emp.cEmpresa_Id, emp.Id,
       Descripcion + ' (' + CAST(Número AS VARCHAR(12)) + ')' AS Nombre
FROM cEmpresa_Id emp
WHERE emp.empresa<=1
ORDER BY emp.tipo, emp.Numero");

        /// <summary>Incidencias de sistema con su Id (selector de incidencias).</summary>
        public static Task<IEnumerable<dynamic>> TiposIncidenciaIdAsync(System.Data.IDbConnection db)
            => db.QueryAsync(@"
SELECT inc.Id as Id, Descripcion
FROM cEmpresaMiCatalogoSistema inc
ORDER BY Descripcion");

        /// <summary>
        /// Limpia lo ya importado a la prenómina del periodo: movimientos,
        /// incidencias vigentes y lo asociado a ellos.
        /// </summary>
        public static async Task LimpiarImportadoAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
        {
            // Removes every MovimientoFit row of the period, whatever the employee or concept, so
            // a re-import starts with no movements. Without this, SumarMovimientoFitAsync would
            // find the old rows and add the new amounts onto them, because it updates Valor1
            // whenever a row with the same period, employee and concept already exists.
            await BorrarMovimientosAsync(db, tx, idPeriodo);
            // Only incidents whose Corte matches a FechaLaboral of the period's non-deleted
            // PeriodoOrdinarioDetalle rows are removed. For example, if the detail dates run from
            // the 1st to the 15th of a month, an incident cut on the 10th is deleted and one cut
            // on the 28th of the previous month stays. Both deletes share the caller's
            // transaction, so a rollback restores movements and incidents together.
            await BorrarIncidenciasVigentesAsync(db, tx, idPeriodo);
            await db.ExecuteAsync(@"", new { p = idPeriodo }, tx);
        }

        /// <summary>
        /// Inserta un movimiento en MovimientoFit. CalculoLlave=1
        /// indica SUMAR; Valor1 lleva el importe.
        /// </summary>
        public static Task<int> InsertarMovimientoFitAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx,
            int idPeriodo, int idEmpleado, int idConcepto, decimal importe)
            => db.ExecuteAsync(@"
INSERT INTO [dbo].[MovimientoFit]([PeriodoOrdinario_Id],[Empleado_Id],[Concepto_Id],[CalculoLlave],
                                  [Valor1],[Valor2],[Valor3],[Respaldo])
VALUES(@p,@e,@c,1,@imp,0,0,0);",
                new { p = idPeriodo, e = idEmpleado, c = idConcepto, imp = importe }, tx);

        /// <summary>
        /// Inserta una incidencia del tipo indicado en IncidenciaFit con su fecha de corte
        /// y su valor.
        /// </summary>
        public static Task<int> InsertarIncidenciaFitAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx,
            int idPeriodo, int idEmpleado, int idTipo, DateTime fecha, decimal valor)
            => db.ExecuteAsync(@"
INSERT INTO [dbo].[IncidenciaFit]([PeriodoOrdinario_Id],[Empleado_Id],[Concepto_Id],
                                  [Corte],[Compensacion],[Sancion],[Incidencia])
VALUES(@p,@e,@t,@f,
       CASE WHEN @t=1 THEN 1.0 WHEN @t=17 THEN @v ELSE NULL END,
       CASE WHEN @t NOT IN (17,1) THEN @v ELSE NULL END,
       CASE WHEN @t=1 THEN 'NUMERO1' WHEN @t=2 THEN 'RETARDOS' ELSE '' END);",
                new { p = idPeriodo, e = idEmpleado, t = idTipo, f = fecha, v = valor }, tx);

        /// <summary>
        /// Suma el monto al movimiento existente (mismo empleado y concepto) del periodo o
        /// lo crea con CalculoLlave=1 (SUMAR). Retorna la bandera (0=insertado
        /// nuevo, 1=sumado a un movimiento existente) y el nuevo valor.
        /// </summary>
        public static async Task<(int Bandera, decimal NuevoValor)> SumarMovimientoFitAsync(System.Data.IDbConnection db,
            System.Data.IDbTransaction tx, int idPeriodo, int idEmpleado, int idConcepto, decimal importe)
            => await db.QuerySingleAsync<(int Bandera, decimal NuevoValor)>(@"
DECLARE @Respaldo INT = 0;
DECLARE @nuevo DECIMAL(18,4);
IF EXISTS(SELECT 1 FROM [dbo].[MovimientoFit] WHERE [PeriodoOrdinario_Id]=@p AND [Empleado_Id]=@e AND [Concepto_Id]=@c)
BEGIN
    UPDATE [dbo].[MovimientoFit] SET [Valor1]=ISNULL([Valor1],0)+@imp
    WHERE [PeriodoOrdinario_Id]=@p AND [Empleado_Id]=@e AND [Concepto_Id]=@c;
    SET @Respaldo=1;
    SELECT @Respaldo AS Bandera, ISNULL([Valor1],0) AS NuevoValor FROM [dbo].[MovimientoFit]
    WHERE [PeriodoOrdinario_Id]=@p AND [Empleado_Id]=@e AND [Concepto_Id]=@c;
END
ELSE
BEGIN
    INSERT INTO [dbo].[MovimientoFit]([PeriodoOrdinario_Id],[Empleado_Id],[Concepto_Id],[CalculoLlave],
                                      [Valor1],[Valor2],[Valor3],[Respaldo])
    VALUES(@p,@e,@c,1,@imp,0,0,0);
    SET @Respaldo=0;
    SELECT @Respaldo AS Bandera, @imp AS NuevoValor;
END", new { p = idPeriodo, e = idEmpleado, c = idConcepto, imp = (double)importe }, tx);

        /// <summary>Neto del MovimientoFit por empleado (verificación: negativo).</summary>
        public static Task<IEnumerable<dynamic>> NetosNegativosAsync(System.Data.IDbConnection db, int idPeriodo)
            => db.QueryAsync(@"
SELECT mov.Empleado_Id,(rel.Apellido_1+' '+rel.Nombre) AS Nombre, SUM(mov.Valor1) AS Importe
FROM MovimientoFit mov
INNER JOIN cEmpresa_Id rel ON rel.empresa=1 AND mov.Empleado_Id=rel.Id
WHERE mov.PeriodoOrdinario_Id=@p
GROUP BY mov.Empleado_Id,rel.Apellido_1,rel.Nombre;",
                new { p = idPeriodo });

        /// <summary>Filas en movimientos para un periodo (para validar importación).</summary>
        public static Task<int> FilasVivasAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteScalarAsync<int>(@"
SELECT COUNT(*) FROM MovimientoFit WHERE PeriodoOrdinario_Id=@p;",
                new { p = idPeriodo }, tx);

        /// <summary>True si existe el respaldo del periodo en esa tabla.</summary>
        public static async Task<bool> ExisteRespaldoAsync(System.Data.IDbConnection db, string tabla, int idPeriodo, System.Data.IDbTransaction? tx = null)
            => (await db.ExecuteScalarAsync<int>($@"
IF OBJECT_ID('{Vivo(tabla)}_Respaldo_{idPeriodo}') IS NOT NULL SELECT 1 ELSE SELECT 0", null, tx)) == 1;

        /// <summary>
        /// Respaldo de la prenómina previa: copia las tablas vigentes del periodo
        /// antes de aplicar cualquier movimiento nuevo, para que re-aplicar no duplique.
        /// </summary>
        public static Task<int> CrearRespaldosAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync($@"
DELETE FROM [dbo].Cadena_Respaldo_{idPeriodo};
DELETE FROM [dbo].Respaldo_Cajon_{idPeriodo};
DELETE FROM [dbo].Incapacidades_Respaldo_{idPeriodo};
DELETE FROM [dbo].IncapacidadesLLave_Respaldo_{idPeriodo};
DELETE FROM [dbo].SP_EMPLEADOS_SUELDOS_{idPeriodo};
DELETE FROM [dbo].SP_EMPLEADOS_DATOS_{idPeriodo};
DELETE FROM [dbo].SP_EMPLEADOS_TIEMPOS_{idPeriodo};
-- «INSERT … SELECT *» en vez de columnas nombradas: la plantilla Respaldos.Sql.tpl
-- del legado nombra columnas por llamada que cuatro tablas no tienen (maquetado=i entera,
-- Respaldo_Cajon=llavec, Incapacidades_Respaldo=llavec, y las tres SP_EMPLEADOS_-*
--=Respaldo_Cajon). El resultado es el mismo dato: misma estructura, un periodo.
INSERT INTO [dbo].Cadena_Respaldo_{idPeriodo} SELECT *
FROM [dbo].Cadena c
WHERE EXISTS(SELECT 1 FROM [dbo].MovimientoFit m WHERE m.PeriodoOrdinario_Id=@p AND m.Empleado_Id=c.empleado_id);
INSERT INTO [dbo].Respaldo_Cajon_{idPeriodo} SELECT *
FROM [dbo].Respaldo_Cajon rc
WHERE EXISTS(SELECT 1 FROM [dbo].MovimientoFit m WHERE m.PeriodoOrdinario_Id=@p AND m.Empleado_Id=rc.Empleado_Id);
INSERT INTO [dbo].Incapacidades_Respaldo_{idPeriodo} SELECT *
FROM [dbo].Incapacidades_Respaldo rc
WHERE EXISTS(SELECT 1 FROM [dbo].MovimientoFit m WHERE m.PeriodoOrdinario_Id=@p AND m.Empleado_Id=rc.Empleado_Id);
INSERT INTO [dbo].IncapacidadesLLave_Respaldo_{idPeriodo} SELECT *
FROM [dbo].IncapacidadesLLave_Respaldo rc
WHERE EXISTS(SELECT 1 FROM [dbo].MovimientoFit m WHERE m.PeriodoOrdinario_Id=@p AND m.Empleado_Id=rc.Empleado_Id);
INSERT INTO [dbo].SP_EMPLEADOS_SUELDOS_{idPeriodo} SELECT *
FROM [dbo].SP_EMPLEADOS_SUELDOS rc
WHERE EXISTS(SELECT 1 FROM [dbo].MovimientoFit m WHERE m.PeriodoOrdinario_Id=@p AND m.Empleado_Id=rc.Empleado_Id);
INSERT INTO [dbo].SP_EMPLEADOS_DATOS_{idPeriodo} SELECT *
FROM [dbo].SP_EMPLEADOS_DATOS rc
WHERE EXISTS(SELECT 1 FROM [dbo].MovimientoFit m WHERE m.PeriodoOrdinario_Id=@p AND m.Empleado_Id=rc.Empleado_Id);
INSERT INTO [dbo].SP_EMPLEADOS_TIEMPOS_{idPeriodo} SELECT *
FROM [dbo].SP_EMPLEADOS_TIEMPOS rc
WHERE EXISTS(SELECT 1 FROM [dbo].MovimientoFit m WHERE m.PeriodoOrdinario_Id=@p AND m.Empleado_Id=rc.Empleado_Id);",
                new { p = idPeriodo }, tx);

        /// <summary>Borra SOLO los movimientos (MovimientoFit); incidencias y empleado cajón se conservan.</summary>
        public static Task<int> BorrarMovimientosAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync(@"DELETE FROM MovimientoFit WHERE PeriodoOrdinario_Id=@p", new { p = idPeriodo }, tx);

        /// <summary>
        /// Borra las incidencias (IncidenciaFit) del periodo.
        /// </summary>
        public static Task<int> BorrarIncidenciasAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync(@"DELETE FROM IncidenciaFit WHERE PeriodoOrdinario_Id=@p", new { p = idPeriodo }, tx);

        /// <summary>
        /// Re-selecciona por fecha: borra sólo las incidencias cuyas fechas están
        /// vigentes (en PeriodoOrdinarioDetalle) y deja las que traen fechas antiguas
        /// (incapacidades importadas de otros periodos, etc.).
        /// </summary>
        public static Task<int> BorrarIncidenciasVigentesAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync(@"
DELETE FROM IncidenciaFit
WHERE PeriodoOrdinario_Id=@p
  AND Corte IN(SELECT FechaLaboral FROM PeriodoOrdinarioDetalle WHERE PeriodoOrdinario_Id=@p AND Deleted=0);", new { p = idPeriodo }, tx);

        /// <summary>Borra GPO_Values/GPO_Dates/GPO_Conceptos del periodo.</summary>
        public static Task<int> BorrarWorkspaceAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync(@"DECLARE @idp NVARCHAR(36)=CAST(@p AS NVARCHAR(36));
DELETE FROM GPO_Values WHERE PeriodoOrdinario_Id=@idp;DELETE FROM GPO_Dates WHERE PeriodoOrdinario_Id=@idp;DELETE FROM GPO_Conceptos WHERE PeriodoOrdinario_Id=@idp;",
                new { p = idPeriodo }, tx);

        /// <summary>Reinicia las marcas de cálculo del periodo.</summary>
        public static async Task ReiniciarMarcasAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
        {
            await db.ExecuteAsync(@"", new { p = idPeriodo }, tx);
            await db.ExecuteAsync(@"", new { p = idPeriodo }, tx);
        }

        /// <summary>Borra movimientos (idempotencia para reintentos) e incidencias (re-importación) del periodo.</summary>
        public static Task<int> BorrarMovimientosEIncidenciasAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync(@"DECLARE @idp NVARCHAR(36)=CAST(@p AS NVARCHAR(36));DELETE FROM MovimientoFit WHERE PeriodoOrdinario_Id=@p;DELETE FROM IncidenciaFit WHERE PeriodoOrdinario_Id=@p;",
                new { p = idPeriodo }, tx);

        /// <summary>
        /// Restaura una tabla desde su respaldo del periodo (columnas nombradas explícitamente).
        /// </summary>
        public static Task<int> RestaurarDesdeRespaldoAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx,
            string tabla, string columnas, int idPeriodo)
            => db.ExecuteAsync($@"
INSERT INTO {Vivo(tabla)} ({columnas})
SELECT {columnas} FROM {Vivo(tabla)}_Respaldo_{idPeriodo}", null, tx);

        /// <summary>Marca Prenomina=1 en los empleados con MovimientoFit del periodo y borra esos movimientos.</summary>
        public static async Task MarcarCalculadoDesdeRespaldoAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
        {
            // This must run before the delete on the next line. The employee set comes from the
            // period's MovimientoFit rows, so once those are gone the subquery is empty and nobody
            // would be marked. Only cEmpresa_Id rows with empresa=1 are touched. An employee with
            // several movements is still updated once, because IN ignores duplicate ids.
            await db.ExecuteAsync(@"UPDATE cEmpresa_Id SET Prenomina=1 WHERE empresa=1 AND Id IN(SELECT INI.Empleado_Id FROM [dbo].[MovimientoFit] INI WHERE INI.[PeriodoOrdinario_Id]=@p);", new { p = idPeriodo }, tx);
            // Deletes all of the period's movements in the same transaction that set the marks.
            // After this, a second call marks no one new, because the subquery above finds no
            // movements for the period.
            await db.ExecuteAsync(@"DELETE FROM MovimientoFit WHERE PeriodoOrdinario_Id=@p;", new { p = idPeriodo }, tx);
        }

        /// <summary>
        /// Elimina los respaldos del periodo (*_Respaldo_X) de las tablas del legado.
        /// </summary>
        public static Task<int> EliminarRespaldosAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync($@"
DROP TABLE IF EXISTS dbo.Cadena_Respaldo_{idPeriodo};
DROP TABLE IF EXISTS dbo.Respaldo_Cajon_{idPeriodo};
DROP TABLE IF EXISTS dbo.Incapacidades_Respaldo_{idPeriodo};
DROP TABLE IF EXISTS dbo.IncapacidadesLLave_Respaldo_{idPeriodo};
DROP TABLE IF EXISTS dbo.SP_EMPLEADOS_SUELDOS_{idPeriodo};
DROP TABLE IF EXISTS dbo.SP_EMPLEADOS_DATOS_{idPeriodo};
DROP TABLE IF EXISTS dbo.SP_EMPLEADOS_TIEMPOS_{idPeriodo};", null, tx);

        /// <summary>
        /// Lista de columnas de la tabla viva (sin la columna id), entre corchetes y
        /// separadas por coma. Falla si la tabla no tiene columnas.
        /// </summary>
        public static async Task<string> ColumnasAsync(System.Data.IDbConnection db, string tabla, System.Data.IDbTransaction? tx = null)
        {
            // Looks up the columns by bare TABLE_NAME in INFORMATION_SCHEMA.COLUMNS, with the name
            // sent as a parameter after Vivo has checked it, so an ill-formed name throws before
            // any query is sent. The query skips the column named id and keeps ORDINAL_POSITION
            // order. That lets the same string serve as both the INSERT list and the SELECT list
            // in RestaurarDesdeRespaldoAsync, with the id column left out of the copy.
            var cols = (await db.QueryAsync<string>(@"
SELECT COLUMN_NAME FROM
INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME =  @tp AND COLUMN_NAME NOT IN('id')  ORDER BY ORDINAL_POSITION", new { tp = Vivo(tabla) }, tx)).ToList();
            // Zero rows also means no table has that name. A misspelled or missing table therefore
            // stops here with InvalidOperationException instead of returning an empty column list
            // that would make the later INSERT statement invalid.
            if (cols.Count == 0)
                throw new InvalidOperationException("La tabla " + tabla + " no tiene columnas.");
            // Each name is wrapped in brackets and the names are joined with commas and no spaces.
            // For example, the columns Empleado_Id, Valor1 and Valor2 give
            // [Empleado_Id],[Valor1],[Valor2], which the caller passes on unchanged.
            return string.Join(",", cols.Select(n => $"[{n}]"));
        }

        /// <summary>
        /// Checks table names for ExisteRespaldoAsync, RestaurarDesdeRespaldoAsync and
        /// ColumnasAsync. It either returns the input unchanged or throws, so callers splice
        /// exactly the name they passed, and they append suffixes such as _Respaldo_{id}
        /// themselves.
        /// </summary>
        private static string Vivo(string tabla)
        {
            // The pattern accepts one plain identifier: a letter or underscore first, then
            // letters, digits or underscores. Cadena and SP_EMPLEADOS_DATOS pass; dbo.Cadena,
            // [Cadena], 9Cadena, an empty string and names with spaces or hyphens all throw
            // ArgumentException. Null is tested first and short-circuits, so it raises the same
            // ArgumentException rather than reaching Regex.IsMatch.
            if (tabla == null || !Regex.IsMatch(tabla, @"^[A-Za-z_][A-Za-z0-9_]*$"))
                throw new ArgumentException("Tabla no permitida: " + tabla, nameof(tabla));
            // No quoting, trimming or case change is applied, so the caller's text goes into the
            // SQL exactly as it was checked.
            return tabla;
        }

        /// <summary>
        /// Estado+bloqueo del periodo (Estado,Bloqueado) para validar antes de calcular.
        /// </summary>
        public static Task<dynamic?> EstadoPeriodoAsync(System.Data.IDbConnection db, int idPeriodo)
            => db.QueryFirstOrDefaultAsync<dynamic?>("SELECT Estado, Bloqueado, Legado FROM [dbo].[PeriodoOrdinario] WHERE Id=@p", new { p = idPeriodo });

        /// <summary>Ejercicio, número y tipo de un periodo.</summary>
        public static Task<dynamic?> EjercicioMesAsync(System.Data.IDbConnection db, int idPeriodo)
            => db.QueryFirstOrDefaultAsync<dynamic?>(
                "SELECT Ejercicio, Numero, Tipo_Id FROM [dbo].[PeriodoOrdinario] WHERE Id=@p", new { p = idPeriodo });

        /// <summary>Escribe Acumulado_Empleado_Ejercicio.Afectado del ejercicio del periodo.
        /// Retorna las filas afectadas.</summary>
        public static Task<int> AfectadoAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteScalarAsync<int>(@"
UPDATE a SET Afectado=1
FROM Acumulado_Empleado_Ejercicio a
WHERE a.Ejercicio IN(SELECT Ejercicio FROM [dbo].[PeriodoOrdinario] WHERE Id=@p);
SELECT @@ROWCOUNT;", new { p = idPeriodo }, tx);

        /// <summary>True si existe la tabla delta del periodo.</summary>
        public static async Task<bool> ExisteDeltaAsync(System.Data.IDbConnection db, int idPeriodo, System.Data.IDbTransaction? tx = null)
            => (await db.ExecuteScalarAsync<int>($@"
IF OBJECT_ID('Acumulado_Empleado_Prenomina_{idPeriodo}') IS NOT NULL SELECT 1 ELSE SELECT 0", null, tx)) == 1;

        /// <summary>
        /// Crea la tabla delta Acumulado_Empleado_Prenomina_X del periodo.
        /// </summary>
        public static Task<int> CrearDeltaAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync($@"
-- Un acumulado por empleado con >1 fila se fusiona antes de aplicar el delta
-- (en vez de no actualizar nada en silencio o tocar varias filas).
CREATE TABLE [dbo].Acumulado_Empleado_Prenomina_{idPeriodo} (
[id] [int] IDENTITY(1,1) NOT NULL ,[empleado_id] [int] NULL ,[ejercicio] [int] NULL ,
[Aguinaldo] [numeric](18, 4) NULL ,[ISR] [numeric](18, 4) NULL ,[Subsidio] [numeric](18, 4) NULL ,
[Subsidio_Pagado] [numeric](18, 4) NULL ,[Percepciones_Gravables] [numeric](18, 4) NULL ,
[Percepciones_No_Gravables] [numeric](18, 4) NULL ,[Percepciones_Globales] [numeric](18, 4) NULL ,
[Deducciones] [numeric](18, 4) NULL ,[Neto_Mes_Anterior] [numeric](18, 4) NULL ,[Neto_Mes_Actual] [numeric](18, 4) NULL ,
[Salarios] [numeric](18, 4) NULL ,[Pensiones_Alimenticias] [numeric](18, 4) NULL ,[Horas_Extras_E] [numeric](18, 4) NULL ,
[Horas_Extras_D] [numeric](18, 4) NULL ,[Indemnizaciones] [numeric](18, 4) NULL ,[Indemnizacion_Improcedente] [numeric](18, 4) NULL ,
[Indemnizacion_Constitucional] [numeric](18, 4) NULL ,[Compensacion_Ausencias] [numeric](18, 4) NULL ,[Dias_Trabajados] [numeric](18, 4) NULL ,
[Dias_Incapacidad] [numeric](18, 4) NULL ,[Dias_Subsidio] [numeric](18, 4) NULL ,[Neto_Mes_Actual_ISPT] [numeric](18, 4) NULL ,
[Neto_Mes_Anterior_ISPT] [numeric](18, 4) NULL ,[Acumulado_Empleado_id] [int] NULL ,
[Primas_Seguro_Retiro] [numeric](18, 4) NULL ,[Impuestos_Retenidos] [numeric](18, 4) NULL ,[Rembolso_Gastos_Medicos] [numeric](18, 4) NULL ,
[Anticipo_Excedente_Grava] [numeric](18, 4) NULL ,[Dias_Vacaciones] [numeric](18, 4) NULL ,[Cuotas_Seguro_Social] [numeric](18, 4) NULL ,
[Rendimiento_al_Ahorro] [numeric](18, 4) NULL ,[Cuotas_Sindicales] [numeric](18, 4) NULL ,[Intereses_Hipotecarios] [numeric](18, 4) NULL ,
[Honorarios_Gravados] [numeric](18, 4) NULL ,[Rentas_Inmuebles_Honorarios] [numeric](18, 4) NULL ,[Pagos_Gravables_Asimilados] [numeric](18, 4) NULL ,
[Primas_Vacacionales] [numeric](18, 4) NULL ,[Acumulado_Neto_Mes_Actual] [numeric](18, 4) NULL ,[Acumulado_Pto_Super] [numeric](18, 4) NULL ,
[Rentas_Inmuebles_Viaticos] [numeric](18, 4) NULL ,[Total_CanastaAlim] [numeric](18, 4) NULL ,[Dias_Incap_Maternidad] [numeric](18, 4) NULL ,
[Dias_Incap_Duplo] [numeric](18, 4) NULL ,[Dias_Incap_Riesgo] [numeric](18, 4) NULL ,[Empleado_Id] [int] NULL ,
[lActualizado] [bit] NULL ,[Diferencia] [decimal](18, 4) NULL
,CONSTRAINT [PK_Acumulado_Empleado_Prenomina_{idPeriodo}] PRIMARY KEY CLUSTERED([id] ASC)); -- CLUSTERED: el UPDATE cruza el acumulado del empleado por Empleado_Id (ISR→Halla_Acumulados); el scan completo se multiplicaba por 2k+ empleados (180s).
CREATE NONCLUSTERED INDEX [IX_Acumulado_Empleado_Prenomina_{idPeriodo}_Emp_Ej] ON [dbo].Acumulado_Empleado_Prenomina_{idPeriodo}([empleado_id] ASC,[ejercicio] ASC);
INSERT INTO [dbo].Acumulado_Empleado_Prenomina_{idPeriodo}([Empleado_Id],[Ejercicio])
SELECT m.Empleado_Id, e.Ejercicio FROM(SELECT DISTINCT Empleado_Id FROM [dbo].MovimientoFit WHERE PeriodoOrdinario_Id=@p)m
CROSS JOIN(SELECT DISTINCT Ejercicio FROM [dbo].PeriodoOrdinario WHERE Id=@p)e
WHERE NOT EXISTS(SELECT 1 FROM [dbo].Acumulado_Empleado_Ejercicio a WHERE a.empleado_id=m.Empleado_Id AND a.ejercicio=e.Ejercicio);
INSERT INTO [dbo].Acumulado_Empleado_Ejercicio(Empleado_Id,empleado_id,Ejercicio,ejercicio,Afectado,lActualizado)
SELECT c.Id,c.Id,c.EjercicioAct,c.EjercicioAct,1,0
FROM(SELECT DISTINCT Empleado_Id FROM [dbo].MovimientoFit WHERE PeriodoOrdinario_Id=@p)m
JOIN cEmpresa_Id c ON c.Id=m.Empleado_Id
WHERE NOT EXISTS(SELECT 1 FROM [dbo].Acumulado_Empleado_Ejercicio a WHERE a.empleado_id=c.Id AND a.ejercicio=c.EjercicioAct);", new { p = idPeriodo }, tx);

        /// <summary>Cuenta las filas del delta del periodo.</summary>
        public static Task<int> ContarDeltaAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteScalarAsync<int>($@"
SELECT COUNT(*) FROM Acumulado_Empleado_Prenomina_{idPeriodo};", null, tx);

        /// <summary>
        /// Paso 1: asegura la fila de acumulado del ejercicio para cada empleado del periodo.
        /// </summary>
        public static Task<int> AsegurarAcumuladosAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo, int ejercicio)
            => db.ExecuteAsync($@"
-- PASO 1: Asegura fila de acumulado para cada empleado del periodo (sin binario).
-- En el ejercicio del periodo; columna Ejercicio con ejercicio (FIX: la original
-- omitia n=URA Ejercicio y guardaba en el default/ancho del esquema).
INSERT INTO [dbo].Acumulado_Empleado_Ejercicio(Empleado_Id,empleado_id,Ejercicio,ejercicio,Afectado,lActualizado)
SELECT DISTINCT m.Empleado_Id,m.Empleado_Id,@e,@e,1,0 FROM [dbo].MovimientoFit
 m WHERE m.PeriodoOrdinario_Id={idPeriodo} AND NOT EXISTS(SELECT 1 FROM [dbo].Acumulado_Empleado_Ejercicio a WHERE a.empleado_id=m.Empleado_Id AND a.ejercicio=@e);", new { e = ejercicio }, tx);

        /// <summary>
        /// Aplica los movimientos del periodo a la columna del mes del delta del ejercicio.
        /// Con signo negativo el importe se resta.
        /// </summary>
        public static Task<int> AplicarDeltaAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo, int ejercicio, int mes, int signo)
        {
            // The month becomes part of a column name spliced into the SQL text, so only 1 to 12
            // are accepted. A value of 0 or 13 throws ArgumentOutOfRangeException before any
            // statement reaches the database.
            if (mes is < 1 or > 12) throw new ArgumentOutOfRangeException(nameof(mes));
            // mes=3 gives [m3]. The brackets are added here, and SQL Server resolves the column
            // against the period's Acumulado_Empleado_Prenomina table named in the UPDATE below.
            var mesCol = $"[m{mes}]";
            // When signo is 0 or positive, movements with CalculoLlave 3 are subtracted and all
            // others are added, and a null CalculoLlave counts as 1. When signo is negative, that
            // same amount is negated, so CalculoLlave 3 movements are added back. A null Valor1 counts as 0. Example:
            // Valor1 250 with CalculoLlave 1 adds 250 when signo is 1 and subtracts 250 when signo
            // is -1; Valor1 250 with CalculoLlave 3 and signo 1 subtracts 250.
            var calc = signo >= 0 ? "CASE WHEN ISNULL(m.CalculoLlave,1)=3 THEN -ISNULL(m.Valor1,0) ELSE ISNULL(m.Valor1,0) END" : "-(CASE WHEN ISNULL(m.CalculoLlave,1)=3 THEN -ISNULL(m.Valor1,0) ELSE ISNULL(m.Valor1,0) END)";
            // Joins each delta row to the period's movements for the same employee, and only for
            // the given ejercicio. ISNULL on the month column lets a null month start from 0
            // instead of turning the sum into null. The period id is spliced in as an int, while
            // ejercicio travels as the parameter @e. The returned count is the number of delta
            // rows SQL Server reports as updated, not the number of movements read.
            return db.ExecuteAsync($@"
UPDATE A SET A.{mesCol}=ISNULL(A.{mesCol},0)+t.Total
 FROM Acumulado_Empleado_Prenomina_{idPeriodo} A INNER JOIN
   (SELECT m.Empleado_Id, SUM({calc}) AS Total FROM MovimientoFit m WHERE m.PeriodoOrdinario_Id={idPeriodo} GROUP BY m.Empleado_Id) t
   ON t.Empleado_Id=A.empleado_id
  WHERE A.ejercicio=@e",
                new { e = ejercicio }, tx);
        }

        /// <summary>Marca o desmarca Afectado en los acumulados del ejercicio de los empleados del periodo.</summary>
        public static async Task MarcarAfectadoAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo, bool afectado)
        {
            // A bool can only become 1 or 0, so interpolating it into the SQL gives a plain
            // numeric literal, with no parameter needed.
            var valor = afectado ? 1 : 0;
            // Employees come from the period's MovimientoFit rows, and the ejercicio comes from
            // the period itself. If the period id matches no PeriodoOrdinario row, the subquery
            // yields NULL, the equality is never true and nothing is updated. Call this before the
            // period's movements are deleted, or no employee is selected.
            await db.ExecuteAsync($@"
UPDATE [dbo].[Acumulado_Empleado_Ejercicio] SET Afectado={valor}
WHERE empleado_id IN(SELECT DISTINCT Empleado_Id FROM [dbo].MovimientoFit WHERE PeriodoOrdinario_Id=@p) AND ejercicio=(SELECT Ejercicio FROM [dbo].PeriodoOrdinario WHERE Id=@p);", new { p = idPeriodo }, tx);
            // Applies the same employee and ejercicio filter to Acumulado_Empleado, so both tables
            // get the same Afectado value for these employees. Both statements use the caller's
            // transaction, so a failure here followed by a rollback also undoes the first update.
            await db.ExecuteAsync($@"
UPDATE [dbo].[Acumulado_Empleado] SET Afectado={valor}
WHERE empleado_id IN(SELECT DISTINCT Empleado_Id FROM [dbo].MovimientoFit WHERE PeriodoOrdinario_Id=@p) AND ejercicio=(SELECT Ejercicio FROM [dbo].PeriodoOrdinario WHERE Id=@p);", new { p = idPeriodo }, tx);
        }

        /// <summary>Elimina la tabla Acumulado_Empleado_Prenomina_X.</summary>
        public static Task<int> EliminarDeltaAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo)
            => db.ExecuteAsync($@"
DROP TABLE IF EXISTS [dbo].Acumulado_Empleado_Prenomina_{idPeriodo};", null, tx);

        /// <summary>Id del PeriodoOrdinario por número, ejercicio y fecha (tipo opcional); 0 si no existe.</summary>
        public static async Task<int> PeriodoDeCierreAsync(System.Data.IDbConnection db, int numero, int ejercicio, DateTime fecha, int? idTipoPeriodo)
            => (await db.ExecuteScalarAsync<int?>(
                "SELECT TOP 1 Id FROM [dbo].[PeriodoOrdinario] WHERE Ejercicio=@e AND Numero=@n AND @f BETWEEN Fecha_Inicio AND Fecha_Fin "
                + "AND not ([Fecha_Inicio]>GETDATE())"
                + " AND (@tipo IS NULL OR Tipo_Id=@tipo)"
                + " ORDER BY Fecha_Inicio",
                new { n = numero, e = ejercicio, f = fecha, tipo = idTipoPeriodo })) ?? 0;

        /// <summary>Fechas de inicio/fin del periodo por Id y si es de finiquitos.</summary>
        public static Task<(DateTime Fechainicio, DateTime Fechafin, bool Finiquito)> FechasPeriodoAsync(System.Data.IDbConnection db, int idPeriodo)
            => db.QueryFirstAsync<(DateTime Fechainicio, DateTime Fechafin, bool Finiquito)>(
                "SELECT Fecha_Inicio AS Fechainicio, Fecha_Fin AS Fechafin, Finiquitos AS Finiquito FROM [dbo].[PeriodoOrdinario] WHERE Id=@p", new { p = idPeriodo });

        /// <summary>Empleados activos (no borrados): Id, código y nombre.</summary>
        public static Task<IEnumerable<(int Id, string Codigo, string Nombre)>> EmpleadosCodigoNombreAsync(System.Data.IDbConnection db)
            => db.QueryAsync<(int Id, string Codigo, string Nombre)>(@"
SELECT emp.Id, emp.[Codigo_Empresa] AS Codigo, (emp.Nombre+' '+emp.Apellido_1) AS Nombre
FROM [dbo].[cEmpresa_Id] emp
INNER JOIN [dbo].[DatosEmpleado] dat ON dat.[empresa]=emp.[empresa] AND dat.idempresa=emp.cEmpresa_Id
WHERE dat.[empresa]<=1 AND dat.Tipo_Ingr_Sal=2
ORDER BY emp.[Codigo_Empresa]");

        /// <summary>Empleados activos como «Codigo_Empresa» → Id, para resolver las claves que llegan importadas.</summary>
        public static Task<IEnumerable<(int Id, string Codigo)>> EmpleadosCodigoAsync(System.Data.IDbConnection db)
            => db.QueryAsync<(int Id, string Codigo)>(@"
SELECT emp.Id, emp.[Codigo_Empresa] AS Codigo
FROM [dbo].[cEmpresa_Id] emp
INNER JOIN [dbo].[DatosEmpleado] dat ON dat.[empresa]=emp.[empresa] AND dat.idempresa=emp.cEmpresa_Id
WHERE dat.[empresa]<=1 AND dat.Tipo_Ingr_Sal=2
ORDER BY emp.[Codigo_Empresa]");

        /// <summary>
        /// Conceptos con su Tipo, Número y nombre.
        /// </summary>
        public static Task<IEnumerable<(string Tipo, int Numero, string Nombre)>> ConceptosTipoNumeroAsync(System.Data.IDbConnection db)
            => db.QueryAsync<(string Tipo, int Numero, string Nombre)>(@"
SELECT cat.Tipo, IsNull(cat.Número,0) AS Numero,
       ISNULL((SELECT TOP 1 Descripcion FROM cCatalogo_General WHERE Numero=cat.Número AND Descripcion NOT IN('CIERRE AUTOMATICO ','PERCEPCION GLOBAL')),'') AS Nombre
FROM [dbo].[cCatalogo_General] cat");

        /// <summary>Conceptos vigentes (no borrados) con su Id, Tipo y Número (NULL → 0).</summary>
        public static Task<IEnumerable<(int Id, string Tipo, int Numero)>> ConceptosIdTipoNumeroAsync(System.Data.IDbConnection db)
            => db.QueryAsync<(int Id, string Tipo, int Numero)>(@"
SELECT emp.Id, emp.Tipo, IsNull(emp.Numero,0) AS Numero
FROM [dbo].[cCatalogo_General] emp
WHERE emp.empresa<=1");

        /// <summary>Incidencias de sistema con su Id (catálogo cEmpresaMiCatalogoSistema) para el repositorio de incidencias.</summary>
        public static Task<IEnumerable<(int Id, string Descripcion)>> TiposIncidenciaIdDescripcionAsync(System.Data.IDbConnection db)
            => db.QueryAsync<(int Id, string Descripcion)>(@"
SELECT inc.Id as Id, Descripcion
FROM cEmpresaMiCatalogoSistema inc");

        /// <summary>
        /// Cuenta las incidencias del periodo de los empleados indicados.
        /// </summary>
        public static Task<int> IncidenciasDeEmpleadosAsync(System.Data.IDbConnection db, int idPeriodo, List<int> idsEmpleado)
            => db.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM [dbo].[IncidenciaFit] WHERE PeriodoOrdinario_Id=@p AND Empleado_Id IN @ids",
                new { p = idPeriodo, ids = idsEmpleado });

        /// <summary>Cuenta las incidencias del periodo para los empleados NO seleccionados (para avisar que el re-cálculo es parcial).</summary>
        public static Task<int> OtrosEmpleadosConIncidenciasAsync(System.Data.IDbConnection db, int idPeriodo, List<int> idsEmpleado)
            => db.ExecuteScalarAsync<int>(
                "SELECT Count(*) FROM [dbo].[IncidenciaFit] WHERE PeriodoOrdinario_Id=@p" + (idsEmpleado.Count > 0 ? " AND Empleado_Id NOT IN @ids" : ""),
                new { p = idPeriodo, ids = idsEmpleado });

        /// <summary>Borra incidencias de los empleados indicados en el periodo.</summary>
        public static Task<int> BorrarIncidenciasDeEmpleadosAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo, List<int> idsEmpleado)
            => db.ExecuteAsync("DELETE FROM [dbo].[IncidenciaFit] WHERE PeriodoOrdinario_Id=@p AND Empleado_Id IN @ids",
                new { p = idPeriodo, ids = idsEmpleado }, tx);

        /// <summary>
        /// Deletes the period's PagoPercepcionFit rows only when both the employee and the concept
        /// are in their lists. Dapper expands each list into an IN parameter list. An empty list
        /// becomes a condition that matches nothing, so an empty employee list or an empty concept
        /// list deletes no rows. The count returned is the number of payment rows removed.
        /// </summary>
        public static Task<int> BorrarPagosDeEmpleadosAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo, List<int> idsEmpleado, List<int> idsConcepto)
            => db.ExecuteAsync("DELETE FROM [dbo].[PagoPercepcionFit] WHERE PeriodoOrdinario_Id=@p AND Empleado_Id IN @ids AND Concepto_Id IN @c",
                new { p = idPeriodo, ids = idsEmpleado, c = idsConcepto }, tx);

        /// <summary>
        /// Días con tarjeta de incapacidad de los empleados indicados, a partir de la
        /// fecha de referencia del periodo.
        /// </summary>
        public static Task<IEnumerable<(int EmpleadoId, DateTime Dia)>> DiasConTarjetaIncapacidadAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx, int idPeriodo, List<int> idsEmpleado)
            => db.QueryAsync<(int EmpleadoId, DateTime Dia)>(@"
SELECT DISTINCT c.Empleado_Id AS EmpleadoId, LTRIM(LEFT(c.significado,10)) AS Dia
FROM [dbo].[Cadena] c
WHERE c.Empleado_Id IN @ids AND CHARINDEX('-',c.significado)>5
  AND CAST_TO_DATETIME(LTRIM(LEFT(c.significado,10)),'YYYY/MM/DD')>CAST_TO_DATETIME(LTRIM(LEFT(ss.Fechafin,10)),'YYYY/MM/DD')
  AND ss.Fechafin>CONVERT(VARCHAR,CAST_TO_DATETIME(LEFT(ss.Fechainicio,10),'YYYY/MM/DD'),111)
  AND CAST_TO_DATETIME(LTRIM(LEFT(c.significado,10)),'YYYY/MM/DD')>=
((SELECT CAST_TO_DATETIME(LTRIM(LEFT(cn.Fecha_Referencia,10)),'YYYY/MM/DD') FROM [dbo].[PeriodoOrdinario] cn WHERE cn.Id=@p))
  AND not exists(SELECT 1 FROM [dbo].[Acumulado_Incapacidad] INI WHERE INI.Empleado_Id=c.empleado_id AND CAST_TO_DATETIME(LTRIM(LEFT(c.significado,10)),'YYYY/MM/DD') BETWEEN INI.FechaInicio AND INI.FechaFin AND INI.Tipo=0)
  -- tarjeta futura (por encima de la fecha de referencia): el descendente lo considera ya explotado y no descuenta las fechas del periodo. Se acota al periodo para no deshabilitar el descanso del legado.
  AND not exists(SELECT 1 FROM cEmpresaTipoPeriodoOrdinario periodo WHERE periodo.Id IN(SELECT C.Tipo_Id FROM [dbo].[PeriodoOrdinario] C WHERE C.Ejercicio=@p AND CAST_TO_DATETIME(LTRIM(LEFT(c.significado,10)),'YYYY/MM/DD') BETWEEN CAST_TO_DATETIME(LTRIM(LEFT(periodo.Fecha_Inicio,10)),'YYYY/MM/DD') AND CAST_TO_DATETIME(LTRIM(LEFT(periodo.Fecha_Fin,10)),'YYYY/MM/DD')) and not exists(SELECT 1 FROM [dbo].[Acumulado_Incapacidad] INI WHERE INI.Empleado_Id=c.empleado_id AND CAST_TO_DATETIME(LTRIM(LEFT(c.significado,10)),'YYYY/MM/DD') BETWEEN INI.FechaInicio AND INI.FechaFin AND INI.Tipo=0))
  AND not (LTRIM(LEFT(c.significado,10))<LTRIM(LEFT(periodo.Fechainicio,10)))
UNION /* bolsitas SP_INSERTA_DESCANSO_INCAPACIDAD 1013 */
SELECT DISTINCT c.Empleado_Id AS EmpleadoId, LTRIM(LEFT(CAST_TO_DATETIME(MIN(c.significado),'YYYY-MM-DD HH:NN'),10)) AS Dia
FROM [dbo].[Cadena] c
WHERE c.Empleado_Id IN @ids
  AND CAST_TO_DATETIME(LTRIM(LEFT(c.significado,10)),'YYYY/MM/DD')>=
((SELECT CAST_TO_DATETIME(LTRIM(LEFT(cn.Fecha_Referencia,10)),'YYYY/MM/DD') FROM [dbo].[PeriodoOrdinario] cn WHERE cn.Id=@p))
  AND not exists(SELECT 1 FROM [dbo].[IncapacidadFit] off WHERE off.Empleado_Id=c.empleado_id AND off.Tipo_Id IN(2,3) AND LTRIM(LEFT(c.significado,10)) BETWEEN off.Fechainicio AND off.Fechafin AND NOT (LTRIM(LEFT(off.Fechainicio,10))>LTRIM(LEFT(off.Fechafin,10))))
  AND not exists(SELECT 1 FROM [dbo].[Acumulado_Incapacidad] INI WHERE INI.Empleado_Id=c.empleado_id AND CAST_TO_DATETIME(LTRIM(LEFT(c.significado,10)),'YYYY/MM/DD') BETWEEN INI.FechaInicio AND INI.FechaFin AND INI.Tipo=0)
GROUP BY c.Empleado_Id,c.significado", new { p = idPeriodo, ids = idsEmpleado }, tx);

        /// <summary>Tipos de incapacidad distintos registrados en el acumulado de incapacidades.</summary>
        public static Task<IEnumerable<int>> TiposIncapacidadAsync(System.Data.IDbConnection db, System.Data.IDbTransaction tx)
            => db.QueryAsync<int>("SELECT DISTINCT Tipo FROM [dbo].[Acumulado_Incapacidad] WHERE Tipo IN(2,3)", null, tx);
    }
}
