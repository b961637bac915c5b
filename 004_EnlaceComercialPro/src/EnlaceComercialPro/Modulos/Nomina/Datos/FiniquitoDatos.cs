/*
 * Reads the employee roster and the per-employee amounts a severance calculation needs, and keeps
 * a log of generated severances. Every method is a static, stateless Dapper call on a connection
 * the caller opens and owns, returning dynamic rows, tuples or scalars, and none of them takes a
 * transaction. The roster and single-employee queries pick the employee. The balance, vacation,
 * minimum-wage and exempt-income lookups supply the amounts. The log table has to exist through
 * AsegurarTablaAsync before GuardarAsync inserts into it, after which HistorialAsync and
 * EliminarAsync read and prune it.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

/// <summary>
/// Acceso a datos del generador masivo de finiquitos: salidas de empleados en la empresa seleccionada,
/// días de salario mínimo, FONACOT, Infonavit permanente y días gozados/pagados de vacaciones.
/// </summary>
public static class FiniquitoDatos
{
    /// <summary>
    /// Lists Bajas rows with a display name made of trimmed first surname, second surname and given
    /// name. NULLIF turns a blank part into NULL, and under SQL Server's default null concatenation
    /// any NULL part makes the whole sum NULL, so ISNULL falls back to trimmed Nombre. With bajas
    /// true only rows with a FechaBaja come back; with false, rows without one or whose FechaBaja
    /// is still after today. FechaBaja, MotivoBaja and IndemnizacionExcluida come from a type 'B'
    /// Faltas row on that same date, so they are NULL when no such row exists.
    /// </summary>
    public static Task<IEnumerable<dynamic>> EmpleadosAsync(IDbConnection db, bool bajas) =>
        db.QueryAsync<dynamic>("""
            SELECT b.IdEmpleado, b.Codigo,
                   ISNULL(NULLIF(LTRIM(RTRIM(b.Apellido1E)),'') + ' ' + NULLIF(LTRIM(RTRIM(b.Apellido2E)),'') + ' ' + NULLIF(LTRIM(RTRIM(b.NombreE)),''),
                          LTRIM(RTRIM(b.Nombre))) AS Nombre,
                   b.IdEmpresa, e.Nombre2 AS Empresa, b.Puesto, b.FechaAntiguedad,
                   b.SalarioBase AS SDI, b.NoAplicaTIISR, b.PensionAlimenticia,
                   f.FechaBaja, f.MotivoBaja, f.NoIndemnizacion AS IndemnizacionExcluida
            FROM Bajas b
            JOIN DatosEmpresas e ON e.IdEmpresa = b.IdEmpresa
            LEFT JOIN Faltas f ON f.IdEmpleado = b.IdEmpleado AND f.Fecha = b.FechaBaja AND f.Tipo = 'B'
            WHERE (@bajas = 1 AND b.FechaBaja IS NOT NULL)
               OR (@bajas = 0 AND (b.FechaBaja IS NULL OR CONVERT(date, GETDATE()) < b.FechaBaja))
            ORDER BY ISNULL(NULLIF(LTRIM(RTRIM(b.Apellido1E)),''), LTRIM(RTRIM(b.Nombre))),
                     ISNULL(NULLIF(LTRIM(RTRIM(b.NombreE)),''), LTRIM(RTRIM(b.Nombre)))
            """, new { bajas = bajas ? 1 : 0 });

    /// <summary>
    /// Returns the first Bajas row whose Codigo matches, or null when none does; with no ORDER BY,
    /// a repeated code yields an unspecified row. Unlike EmpleadosAsync, the name is just the
    /// trimmed Nombre, and FechaBaja, MotivoBaja and IndemnizacionExcluida are read from Bajas
    /// itself rather than from Faltas, so they are filled whenever Bajas holds them. The inner join
    /// to DatosEmpresas means an employee whose IdEmpresa has no company row is not found.
    /// </summary>
    public static Task<dynamic?> EmpleadoAsync(IDbConnection db, string codigo) =>
        db.QueryFirstOrDefaultAsync<dynamic>("""
            SELECT b.IdEmpleado, b.Codigo, LTRIM(RTRIM(b.Nombre)) AS NombreCompleto,
                   b.IdEmpresa, e.Nombre2 AS Empresa, b.Puesto,
                   b.FechaAntiguedad, b.FechaAlta, b.FechaBaja, b.MotivoBaja,
                   b.SalarioBase AS SDI, b.NoAplicaTIISR, b.PensionAlimenticia, b.NoIndemnizacion AS IndemnizacionExcluida
            FROM Bajas b JOIN DatosEmpresas e ON e.IdEmpresa = b.IdEmpresa
            WHERE b.Codigo = @cod
            """, new { cod = codigo });

    /// <summary>Salario mínimo general vigente del catálogo de tarifas (SALARIOS_MINIMOS).</summary>
    public static Task<(int Idtarifa, int NrenNo)> SalarioMinimoAsync(IDbConnection db, decimal minimo) =>
        db.QueryFirstOrDefaultAsync<(int, int)>(
            "SELECT TOP 1 IDTARIFA, NRENNO FROM SALARIOS_MINIMOS WHERE TOPESALARIO = @m AND GENERAL = 1",
            new { m = minimo });

    /// <summary>Última fecha pagada (WC_HASTA del último periodo tipo 2) entre la antigüedad y la salida.</summary>
    public static Task<DateTime?> UltimoPeriodoPagadoAsync(IDbConnection db, int idEmpleado, DateTime hasta) =>
        db.ExecuteScalarAsync<DateTime?>("""
            SELECT MAX(w.WC_HASTA)
            FROM WC_Tnomina_Empleados_Empresas x
            JOIN WC_Tperiodos w ON w.IDPERIODO = x.IDPERIODO AND w.TIPO = 2
              AND CONVERT(date, x.FECHAPAGO) < dbo.fu_dl(@id, CONVERT(date, w.WC_HASTA), 3, DATEDIFF(day, CONVERT(date, w.WC_DESDE), CONVERT(date, w.WC_HASTA)) + 1, 1, 0, -1)
            JOIN WC_Tperiodos y ON y.IDPERIODO = x.IDPERIODO AND CONVERT(date, w.WC_HASTA) <= @f
            WHERE x.IDEMPLEADO = @id AND w.WC_HASTA >= dbo.fu_dl(@id, '', 5, 0, 1, 0, -1)
            """, new { id = idEmpleado, f = hasta });

    /// <summary>Días de vacaciones gozados (capturados en <c>Vacaciones</c>) desde una fecha.</summary>
    public static Task<dynamic?> VacacionesGozadasAsync(IDbConnection db, int idEmpleado, DateTime desde) =>
        db.QueryFirstOrDefaultAsync<dynamic>("""
            SELECT COUNT(S.FECHAPAGO) AS Dias, MIN(S.FECHAPAGO) AS Desde, MAX(S.FECHAPAGO) AS Hasta
            FROM Vacaciones S WHERE S.IDEMPLEADO = @id AND CONVERT(date, S.FECHAPAGO) >= @desde
            """, new { id = idEmpleado, desde });

    /// <summary>Saldo pendiente de FONACOT del empleado.</summary>
    public static Task<decimal> FonacotAsync(IDbConnection db, int idEmpleado) =>
        db.ExecuteScalarAsync<decimal>("""
            SELECT ISNULL(SUM(p.IMPORTE), 0) - ISNULL(SUM(n.IMPORTE), 0) AS Monto
            FROM dbo.WC_Nomfonacot_Tablaamortizacion p INNER JOIN dbo.WC_Nom_Fonacot_Emp e ON p.ID_AMORTIZACION = e.ID
             LEFT OUTER JOIN (SELECT t.ID_TABLAAMORTIZACION, SUM(d.IMPORTE) AS IMPORTE
                              FROM dbo.WC_Nomfonacot_Pagos t
                              INNER JOIN dbo.WC_Nomfonacot_detallePago d ON d.ID_PAGO = t.ID_PAGO
                              WHERE t.CONCILIADO = 'NO'
                              GROUP BY t.ID_TABLAAMORTIZACION) n ON n.ID_TABLAAMORTIZACION = p.ID_TABLAAMORTIZACION
            WHERE e.ID_EMPLEADO = @id
              AND (NOT EXISTS (SELECT 1 FROM dbo.WC_Nomfonacot_Pagos t WHERE t.ID_TABLAAMORTIZACION = p.ID_TABLAAMORTIZACION)
                   OR EXISTS (SELECT 1 FROM dbo.WC_Nomfonacot_Pagos t WHERE t.ID_TABLAAMORTIZACION = p.ID_TABLAAMORTIZACION AND t.CONCILIADO = 'NO'))
            """, new { id = idEmpleado });

    /// <summary>Crédito Infonavit permanente del empleado.</summary>
    public static Task<dynamic?> InfonavitPermanenteAsync(IDbConnection db, int idEmpleado) =>
        db.QueryFirstOrDefaultAsync<dynamic>("""
            SELECT TOP 1 NUMERO_CREDITO, TipoDeDescuento AS DescuentoInfonavitTipo, Monto AS DescuentoInfonavitValor
            FROM dbo.EMPLEADOS_DESCUENTO
            WHERE IDEMPLEADO = @id AND IDESTATUSDESCUENTO = 4 AND GETDATE() BETWEEN DESDE AND HASTA
              AND MONTO > 0 AND IDPERIODICIDAD > 0
            """, new { id = idEmpleado });

    /// <summary>Percepciones exentas ya pagadas en el ejercicio, por código de percepción SAT.</summary>
    public static Task<dynamic?> ExentosPagadosEnElAnioAsync(IDbConnection db, int idEmpleado, int anio) =>
        db.QueryFirstOrDefaultAsync<dynamic>("""
            SELECT SUM(CASE WHEN x.CP_BASE_IMPUESTO_0 = '001' THEN CF_CANTIDADmov ELSE 0 END) AS Aguinaldo,
                   SUM(CASE WHEN x.CP_BASE_IMPUESTO_0 = '002' THEN CF_CANTIDADmov ELSE 0 END) AS Indemnizacion,
                   SUM(CASE WHEN x.CP_BASE_IMPUESTO_0 = '003' THEN CF_CANTIDADmov ELSE 0 END) AS Prima
            FROM WC_Tnomina_Empleados a
            JOIN WC_Tnomina_Empleados_Movimientos x ON a.IDEMPLEADO = x.CF_IDEMPLEADO AND a.IDPERIODO = x.IDPERIODO
            JOIN Catalogo_de_Percepciones y ON x.CP_CLAVESAT_DD_0 = y.CP_PERCEPCION
            JOIN WC_Catalogo_Conceptos n ON n.ID = y.CP_ID AND n.CLAVEQUINCENAL = x.CLAVEQUINCENAL
            WHERE a.IDEMPLEADO = @id AND n.SAT_SUMAR_EN_NOMINA_IDSAT_ID = 5 AND YEAR(a.WC_ANHO) = @anio
            """, new { id = idEmpleado, anio });

    // ─── Persistencia de finiquitos generados ───

    /// <summary>
    /// Crea la tabla <c>Wc_Nominas_Finiquitos</c> si no existe (IF NOT EXISTS, seguro de repetir y
    /// tolerante a concurrencia). Cada finiquito generado queda registrado aquí para consultarlo y
    /// reimprimirlo después. IdPeriodo y Montos se guardan como JSON.
    /// </summary>
    public static Task<int> AsegurarTablaAsync(IDbConnection db) =>
        db.ExecuteAsync("""
            IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'Wc_Nominas_Finiquitos' AND schema_id = SCHEMA_ID('dbo'))
            BEGIN
                CREATE TABLE dbo.Wc_Nominas_Finiquitos(
                    Id INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_Wc_Nominas_Finiquitos PRIMARY KEY,
                    CodigoEmpleado NVARCHAR(20) NULL,
                    NombreEmpleado NVARCHAR(120) NULL,
                    RFCEmpleado NVARCHAR(20) NULL,
                    IdEmpresa INT NULL,
                    Empresa NVARCHAR(200) NULL,
                    FechaSalida DATE NULL,
                    Motivo NVARCHAR(60) NULL,
                    SDI DECIMAL(18,2) NULL,
                    TipoEmpleado NVARCHAR(40) NULL,
                    Dias INT NULL,
                    IdPeriodo NVARCHAR(500) NULL,
                    TotalRecibo DECIMAL(18,2) NOT NULL CONSTRAINT DF_Wc_Finiq_Total DEFAULT(0),
                    Montos NVARCHAR(MAX) NOT NULL,
                    EsRehire BIT NOT NULL CONSTRAINT DF_Wc_Finiq_Rehire DEFAULT(0),
                    Usuario NVARCHAR(20) NULL,
                    Fecha DATETIME NOT NULL CONSTRAINT DF_Wc_Finiq_Fecha DEFAULT(GETDATE())
                );
            END
            """);

    /// <summary>Inserta un finiquito generado y devuelve su Id (la BD debe tener ya la tabla, <see cref="AsegurarTablaAsync"/>).</summary>
    public static Task<int> GuardarAsync(IDbConnection db, object fila) =>
        db.ExecuteScalarAsync<int>("""
            INSERT INTO dbo.Wc_Nominas_Finiquitos(CodigoEmpleado, NombreEmpleado, RFCEmpleado, IdEmpresa, Empresa, FechaSalida,
                                                  Motivo, SDI, TipoEmpleado, Dias, IdPeriodo, TotalRecibo, Montos, EsRehire, Usuario, Fecha)
            VALUES(@CodigoEmpleado, @NombreEmpleado, @RFCEmpleado, @IdEmpresa, @Empresa, @FechaSalida, @Motivo, @SDI,
                   @TipoEmpleado, @Dias, @IdPeriodo, @TotalRecibo, @Montos, @EsRehire, @Usuario, GETDATE());
            SELECT SCOPE_IDENTITY();
            """, fila);

    /// <summary>Lista los finiquitos generados, más recientes primero.</summary>
    public static Task<IEnumerable<dynamic>> HistorialAsync(IDbConnection db) =>
        db.QueryAsync<dynamic>("""
            SELECT Id, CodigoEmpleado, NombreEmpleado, Empresa, FechaSalida, Motivo, TipoEmpleado, TotalRecibo, EsRehire, Usuario, Fecha
            FROM dbo.Wc_Nominas_Finiquitos
            ORDER BY Fecha DESC, Id DESC
            """);

    /// <summary>Elimina un finiquito del historial por Id. Devuelve las filas afectadas (0 si no existía).</summary>
    public static Task<int> EliminarAsync(IDbConnection db, int id) =>
        db.ExecuteAsync("DELETE FROM dbo.Wc_Nominas_Finiquitos WHERE Id = @id", new { id });
}
