/*
 * Reads and writes the employee record table in SQL Server through Dapper, on whatever
 * IDbConnection the caller passes in. TablasAsync creates the table and its filtered unique
 * indexes on CURP and payroll code, then adds the Centro column in a separate step. The
 * Con...Async probes tell callers whether a column exists, so queries such as ListaAsync can be
 * shaped for databases where that column is still absent. Write methods run on the caller's
 * transaction, so the duplicate lookups should share that transaction with the insert, update or
 * code-linking call they protect. Import paths use the ...SiVacio and Ligar updates, which fill
 * only empty fields and leave values entered by hand untouched.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>
/// Datos de empleados internos. La tabla guarda los campos que importan para
/// plantilla, IMSS y reporte.
/// </summary>
public static partial class ExpedientesDatos
{
    /// <summary>
    /// Crea la tabla si no existe y regresa si quedó creada.
    /// </summary>
    public static async Task<bool> TablasAsync(IDbConnection db)
    {
        // The batch can run any number of times. The table and its four indexes are created only
        // when the table is missing. Centro has its own existence check, so a table that already
        // exists without that column still gets it. The filtered unique indexes allow any number
        // of rows with a NULL CURP or payroll code, but reject two rows with the same non-null
        // value.
        const string sql = @"
IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'ExpedientesEmpleados')
BEGIN
    CREATE TABLE dbo.ExpedientesEmpleados (
        Id                   INT IDENTITY(1,1) PRIMARY KEY,
        -- Enlace al modulo consolidado. Null = no vinculado.
        CodigoNomina         NVARCHAR(20)  NULL,

        -- Nombre es todo lo que aporta el area de RH al ligar el expediente:
        -- la lista del compañero con su número y qué más hace falta.
        NombreCompleto       NVARCHAR(200) NULL,
        ApellidoPaterno      NVARCHAR(100) NULL,
        ApellidoMaterno      NVARCHAR(100) NULL,
        Nombre               NVARCHAR(100) NULL,
        Curp                 NVARCHAR(18)  NULL,
        Rfc                  NVARCHAR(13)  NULL,
        Nss                  NVARCHAR(11)  NULL,
        CodigoPostal         NVARCHAR(5)   NULL,
        Correo               NVARCHAR(150) NULL,
        Telefono             NVARCHAR(30)  NULL,

        -- Relacion laboral
        FechaIngreso         DATE          NULL,
        SalarioDiario        DECIMAL(18,4) NULL,
        Sdi                  DECIMAL(18,4) NULL,
        Periodicidad         NVARCHAR(10)  NULL,  -- D / Q / W / S / M
        Puesto               NVARCHAR(150) NULL,
        Departamento         NVARCHAR(150) NULL,
        Entidad              NVARCHAR(50)  NULL,
        Riesgo               TINYINT       NULL,  -- 1..5
        DiasSemana           TINYINT       NULL,
        TipoTrabajador       TINYINT       NULL,  -- 1=Normal 2=Temporada 3=Differido
        TipoSalario          TINYINT       NULL,  -- 1=Fijo 2=Honorarios 3=Familiar
        Umf                  NVARCHAR(10)  NULL,
        Estatus              NVARCHAR(20)  NOT NULL DEFAULT 'vigente',
        FechaBaja            DATE          NULL,
        Notas                NVARCHAR(400) NULL,

        FechaCreacion        DATETIME      NOT NULL DEFAULT SYSUTCDATETIME(),
        FechaModificacion    DATETIME      NOT NULL DEFAULT SYSUTCDATETIME(),
        UsuarioModificacion  NVARCHAR(50)  NULL
    );

    CREATE UNIQUE INDEX UX_Empleados_Curp
        ON dbo.ExpedientesEmpleados(Curp) WHERE Curp IS NOT NULL;
    CREATE UNIQUE INDEX UX_Empleados_CodigoNomina
        ON dbo.ExpedientesEmpleados(CodigoNomina) WHERE CodigoNomina IS NOT NULL;
    CREATE INDEX IX_Empleados_Estatus ON dbo.ExpedientesEmpleados(Estatus);
    CREATE INDEX IX_Empleados_Departamento ON dbo.ExpedientesEmpleados(Departamento);
END;

-- El centro nace de donde entró el archivo: cada etiqueta en su columna.
-- Así un archivo puede traer empleados de más de uno, y se listan aparte.
IF NOT EXISTS (SELECT 1 FROM sys.columns WHERE object_id = OBJECT_ID('dbo.ExpedientesEmpleados') AND name = 'Centro')
BEGIN
    ALTER TABLE dbo.ExpedientesEmpleados ADD Centro INT NULL;
END;

SELECT CASE WHEN EXISTS (SELECT 1 FROM sys.tables WHERE name = 'ExpedientesEmpleados') THEN 1 ELSE 0 END;";

        // ExecuteScalarAsync returns the batch's final SELECT, which reports whether the table
        // exists after the batch. The result is therefore true even on a run that created nothing.
        // A null result becomes 0 through GetValueOrDefault, which reads as false.
        return (await db.ExecuteScalarAsync<int?>(sql)).GetValueOrDefault() == 1;
    }

    /// <summary>
    /// Checks for the table without creating anything. NssAsync calls it so that it can return null
    /// instead of failing with an invalid-object error.
    /// </summary>
    public static async Task<bool> ExisteTablaAsync(IDbConnection db)
    {
        const string sql = @"
SELECT CASE WHEN EXISTS (SELECT 1 FROM sys.tables WHERE name = 'ExpedientesEmpleados') THEN 1 ELSE 0 END";
        return await db.ExecuteScalarAsync<int>(sql) == 1;
    }

    /// <summary>
    /// Si la columna Centro ya existe. Se protege con INFORMATION_SCHEMA para
    /// que en un servidor donde la migración todavía no corre la lista degrade
    /// en vez de quedar en error.
    /// </summary>
    public static async Task<bool> ConCentrosAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        const string sql = @"
SELECT CASE WHEN EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS
    WHERE TABLE_NAME = 'ExpedientesEmpleados' AND COLUMN_NAME = 'Centro') THEN 1 ELSE 0 END";
        // The optional tx is forwarded because SqlClient rejects a command on a connection with an
        // open transaction unless the command carries it. This lets the probe run in the middle of
        // a transactional save.
        return await db.ExecuteScalarAsync<int>(sql, transaction: tx) == 1;
    }

    /// <summary>
    /// Igual que el de centro, para el código de nómina.
    /// </summary>
    public static async Task<bool> ConCodigoNominaAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        const string sql = @"
SELECT CASE WHEN EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS
    WHERE TABLE_NAME = 'ExpedientesEmpleados' AND COLUMN_NAME = 'CodigoNomina') THEN 1 ELSE 0 END";
        // The CASE yields only 1 or 0, so the comparison returns true exactly when
        // INFORMATION_SCHEMA lists a CodigoNomina column under that table name.
        return await db.ExecuteScalarAsync<int>(sql, transaction: tx) == 1;
    }

    /// <summary>
    /// Igual que el de centro, para el turno del checador.
    /// </summary>
    public static async Task<bool> ConTurnoAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        // Turno is written by AsignarTurnoAltaAsync, AsignarTurnoSiVacioAsync and
        // InsertarImportadoAsync. A caller can use this probe to decide whether those statements
        // can run, because an UPDATE that names a missing column fails.
        const string sql = @"
SELECT CASE WHEN EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.COLUMNS
    WHERE TABLE_NAME = 'ExpedientesEmpleados' AND COLUMN_NAME = 'Turno') THEN 1 ELSE 0 END";
        return await db.ExecuteScalarAsync<int>(sql, transaction: tx) == 1;
    }

    /// <summary>
    /// Lista resumen (para la tabla de la vista). Centro solo se pide si la
    /// migración ya corrió: en un servidor donde todavía no, se regresa null.
    /// q filtra por nombre, CURP, RFC, NSS o código; centro, por el del checador.
    /// </summary>
    public static Task<IEnumerable<object>> ListaAsync(IDbConnection db, string? q, string? estatus, int? centro, bool conRecibos, bool conCentros)
    {
        // When conCentros is false, the SELECT still returns a Centro column filled with NULL, so
        // every row has the same shape. The centre filter is also dropped, so a centro argument is
        // ignored rather than matching nothing.
        var colCentro = conCentros ? ", e.Centro" : ", CAST(NULL AS INT) AS Centro";
        var filtroCentro = conCentros ? "AND (@centro IS NULL OR e.Centro = @centro)" : "";
        // conRecibos decides whether the query references ExpedientesRecibos at all. When true, a
        // correlated EXISTS marks records that have at least one receipt of type 'nomina'. When
        // false, TieneRecibo is a constant 0 cast to BIT, which Dapper maps to false.
        var colRecibo = conRecibos ? "CAST(CASE WHEN EXISTS (SELECT 1 FROM dbo.ExpedientesRecibos r WHERE r.IdExpediente = e.Id AND r.Tipo = 'nomina') THEN 1 ELSE 0 END AS BIT) AS TieneRecibo"
                                   : "CAST(0 AS BIT) AS TieneRecibo";
        var sql = $@"
SELECT e.Id, e.CodigoNomina, e.NombreCompleto, e.Curp, e.Rfc, e.Nss, e.Telefono,
       e.SalarioDiario, e.Sdi, e.Periodicidad, e.Puesto, e.Departamento, e.Entidad,
       e.Riesgo, e.Umf, e.FechaIngreso, e.Estatus,
       {colRecibo}{colCentro}
FROM dbo.ExpedientesEmpleados e
WHERE (@estatus = 'todos' OR e.Estatus = @estatus)
  AND (@q IS NULL OR e.NombreCompleto LIKE '%' + @q + '%'
       OR e.Curp = @q OR e.Rfc = @q OR e.Nss = @q OR e.CodigoNomina = @q)
  {filtroCentro}
ORDER BY e.NombreCompleto";
        // Rows come back as Dapper dynamic rows typed as object, so callers read columns by name.
        // Rows are ordered by full name, so rows with a NULL name sort first.
        return db.QueryAsync<object>(sql, new { q, estatus, centro });
    }

    /// <summary>
    /// Returns null when no row has the id. The column list covers every field from the create
    /// script except Centro, which CentroAsync reads separately.
    /// </summary>
    public static Task<dynamic?> ObtenerAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync(@"
SELECT Id, CodigoNomina, NombreCompleto, ApellidoPaterno, ApellidoMaterno, Nombre, Curp, Rfc, Nss,
       CodigoPostal, Correo, Telefono,
       FechaIngreso, SalarioDiario, Sdi, Periodicidad, Puesto, Departamento, Entidad,
       Riesgo, DiasSemana, TipoTrabajador, TipoSalario, Umf,
       Estatus, FechaBaja, Notas,
       FechaCreacion, FechaModificacion, UsuarioModificacion
FROM dbo.ExpedientesEmpleados WHERE Id = @id", new { id });

    /// <summary>
    /// ExecuteScalarAsync yields null when the SELECT returns no row. The is not null test
    /// therefore turns "a row with this id exists" into true and anything else into false.
    /// </summary>
    public static async Task<bool> ExisteAsync(IDbConnection db, int id) =>
        await db.ExecuteScalarAsync<int?>(
            "SELECT 1 FROM dbo.ExpedientesEmpleados WHERE Id = @id", new { id }) is not null;

    /// <summary>
    /// CURP y RFC de un expediente.
    /// </summary>
    public static Task<(string? Curp, string? Rfc)> CurpRfcAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string? Curp, string? Rfc)>(
            "SELECT Curp, Rfc FROM dbo.ExpedientesEmpleados WHERE Id = @id", new { id });

    /// <summary>NSS del expediente. Null si la tabla todavía no existe.</summary>
    public static async Task<string?> NssAsync(IDbConnection db, int id)
    {
        // This guard costs an extra round trip on every call. In exchange, a database that has not
        // run TablasAsync yet gets null instead of an exception.
        if (!await ExisteTablaAsync(db)) return null;
        // The result is also null when the id matches no row or when that record's NSS is NULL, so
        // a caller cannot tell these cases apart.
        return await db.QueryFirstOrDefaultAsync<string>(
            "SELECT Nss FROM dbo.ExpedientesEmpleados WHERE Id = @id", new { id });
    }

    /// <summary>
    /// CURP del expediente, dentro de la transacción.
    /// </summary>
    public static Task<string?> CurpAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.ExecuteScalarAsync<string?>(
            "SELECT Curp FROM dbo.ExpedientesEmpleados WHERE Id = @id", new { id }, tx);

    /// <summary>
    /// Otro expediente que ya trae esa CURP. Se revisa antes de guardar porque
    /// la columna es única y el guardado se cae con una violación de clave sin
    /// decir por qué. id es el propio al corregir, para no tomarse a sí
    /// mismo por duplicado.
    /// </summary>
    public static Task<int?> OtroConCurpAsync(IDbConnection db, IDbTransaction tx, string curp, int? id) =>
        db.ExecuteScalarAsync<int?>(
            "SELECT TOP 1 Id FROM dbo.ExpedientesEmpleados WHERE Curp = @c AND (@id IS NULL OR Id <> @id)",
            new { c = curp, id }, tx);

    /// <summary>
    /// Desagrega el DTO en parámetros explícitos; los enteros cortos van como byte.
    /// </summary>
    private static object Parametros(ExpedienteDto d, string usuario) => new
    {
        d.Id, d.NombreCompleto, d.ApellidoPaterno, d.ApellidoMaterno, d.Nombre,
        d.Curp, d.Rfc, d.Nss, d.CodigoPostal, d.Correo, d.Telefono,
        d.FechaIngreso, d.SalarioDiario, d.Sdi, d.Periodicidad,
        d.Puesto, d.Departamento, d.Entidad, Riesgo = d.Riesgo.HasValue ? (byte?)d.Riesgo : null,
        DiasSemana = d.DiasSemana.HasValue ? (byte?)d.DiasSemana : null,
        TipoTrabajador = d.TipoTrabajador.HasValue ? (byte?)d.TipoTrabajador : null,
        TipoSalario = d.TipoSalario.HasValue ? (byte?)d.TipoSalario : null,
        d.Umf, d.Estatus, d.FechaBaja, d.Notas, u = usuario
    };

    /// <summary>
    /// The parameter object carries d.Id, but the INSERT never uses it; the identity column assigns
    /// the new Id. FechaCreacion and FechaModificacion take their UTC defaults. Estatus is sent
    /// explicitly, which overrides its 'vigente' default, so d.Estatus must not be null or the NOT
    /// NULL column rejects the row.
    /// </summary>
    public static Task<int> InsertarAsync(IDbConnection db, IDbTransaction tx, ExpedienteDto d, string usuario)
    {
        // CodigoNomina and Centro are not part of the insert; a new record gets its payroll code
        // later through the linking methods below. A CURP that another row already holds makes the
        // statement throw on UX_Empleados_Curp, which is why OtroConCurpAsync is checked first.
        const string sql = @"
INSERT INTO dbo.ExpedientesEmpleados
  (NombreCompleto, ApellidoPaterno, ApellidoMaterno, Nombre,
   Curp, Rfc, Nss, CodigoPostal, Correo, Telefono,
   FechaIngreso, SalarioDiario, Sdi, Periodicidad,
   Puesto, Departamento, Entidad, Riesgo, DiasSemana, TipoTrabajador, TipoSalario,
   Umf, Estatus, FechaBaja, Notas, UsuarioModificacion)
VALUES
  (@NombreCompleto, @ApellidoPaterno, @ApellidoMaterno, @Nombre,
   @Curp, @Rfc, @Nss, @CodigoPostal, @Correo, @Telefono,
   @FechaIngreso, @SalarioDiario, @Sdi, @Periodicidad,
   @Puesto, @Departamento, @Entidad, @Riesgo, @DiasSemana, @TipoTrabajador, @TipoSalario,
   @Umf, @Estatus, @FechaBaja, @Notas, @u);
SELECT CAST(SCOPE_IDENTITY() AS INT);";
        // The same batch returns SCOPE_IDENTITY(), so the caller gets the Id generated by this
        // INSERT and not one produced by a trigger. It is cast to INT to match both the column and
        // the Task<int> result.
        return db.ExecuteScalarAsync<int>(sql, Parametros(d, usuario), tx);
    }

    /// <summary>
    /// Every editable field is overwritten with the DTO's value, nulls included, so a DTO loaded
    /// only partly clears the fields it leaves empty. CodigoNomina, Centro and FechaCreacion are
    /// never changed here, while FechaModificacion is reset to the current UTC time.
    /// </summary>
    public static Task<int> ActualizarAsync(IDbConnection db, IDbTransaction tx, ExpedienteDto d, string usuario)
    {
        const string sql = @"
UPDATE dbo.ExpedientesEmpleados SET
    NombreCompleto = @NombreCompleto, ApellidoPaterno = @ApellidoPaterno,
    ApellidoMaterno = @ApellidoMaterno, Nombre = @Nombre,
    Curp = @Curp, Rfc = @Rfc, Nss = @Nss, CodigoPostal = @CodigoPostal,
    Correo = @Correo, Telefono = @Telefono,
    FechaIngreso = @FechaIngreso, SalarioDiario = @SalarioDiario, Sdi = @Sdi, Periodicidad = @Periodicidad,
    Puesto = @Puesto, Departamento = @Departamento, Entidad = @Entidad, Riesgo = @Riesgo,
    DiasSemana = @DiasSemana, TipoTrabajador = @TipoTrabajador, TipoSalario = @TipoSalario,
    Umf = @Umf, Estatus = @Estatus, FechaBaja = @FechaBaja, Notas = @Notas,
    FechaModificacion = SYSUTCDATETIME(), UsuarioModificacion = @u
WHERE Id = @Id";
        // Returns the number of rows affected, which is 0 when no record has d.Id. Callers can use
        // that to detect an edit of a deleted or unknown record.
        return db.ExecuteAsync(sql, Parametros(d, usuario), tx);
    }

    /// <summary>
    /// El centro del checador del expediente.
    /// </summary>
    public static Task<int?> CentroAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.ExecuteScalarAsync<int?>("SELECT Centro FROM dbo.ExpedientesEmpleados WHERE Id = @id", new { id }, tx);

    /// <summary>
    /// Otro expediente que ya usa ese código, para no dejar duplicados.
    /// Como la CURP: sin esto el guardado se cae con la columna única sin
    /// avisar. Al editar se excluye el que se está tocando, si no él mismo
    /// contaría como duplicado.
    /// </summary>
    public static Task<(int Id, string NombreCompleto)> OtroConCodigoAsync(IDbConnection db, IDbTransaction tx, string codigo, int id) =>
        db.QueryFirstOrDefaultAsync<(int Id, string NombreCompleto)>(
            "SELECT TOP 1 Id, NombreCompleto FROM dbo.ExpedientesEmpleados WHERE CodigoNomina = @cod AND (@id IS NULL OR Id <> @id)",
            new { cod = codigo, id }, tx);

    /// <summary>
    /// Overwrites the code unconditionally, unlike LigarCodigoAsync, and leaves FechaModificacion
    /// and UsuarioModificacion unchanged. A code already held by another row throws on
    /// UX_Empleados_CodigoNomina, so OtroConCodigoAsync should run first in the same transaction.
    /// </summary>
    public static Task<int> GuardarCodigoNominaAsync(IDbConnection db, IDbTransaction tx, int id, string codigo) =>
        db.ExecuteAsync(
            @"UPDATE dbo.ExpedientesEmpleados SET CodigoNomina = @cod WHERE Id = @id",
            new { cod = codigo, id }, tx);

    /// <summary>
    /// Turno con el que se registra el alta.
    /// </summary>
    public static Task<int> AsignarTurnoAltaAsync(IDbConnection db, IDbTransaction tx, int id, int turno) =>
        db.ExecuteAsync(
            @"UPDATE dbo.ExpedientesEmpleados SET Turno = @t WHERE Id = @id",
            new { t = turno, id }, tx);

    /// <summary>
    /// Marca el expediente como modificado por el usuario.
    /// </summary>
    public static Task<int> MarcarModificadoAsync(IDbConnection db, int id, string usuario) =>
        db.ExecuteAsync(
            @"UPDATE dbo.ExpedientesEmpleados SET FechaModificacion = SYSUTCDATETIME(), UsuarioModificacion = @u
WHERE Id = @id", new { id, u = usuario });

    /// <summary>Expedientes sin código de nómina, para el listado de vincular.
    /// deptos entra del catalogo nuevo: se ve de un vistazo en que area esta,
    /// buena parte de nominas viene sin departamento y sin el se confunden.</summary>
    public static Task<IEnumerable<(int Id, string NombreCompleto, string? Rfc, string? Nss, string? Deptos, string? Bloqueo, string? Rol)>> ParaVincularAsync(IDbConnection db) =>
        db.QueryAsync<(int Id, string NombreCompleto, string? Rfc, string? Nss, string? Deptos, string? Bloqueo, string? Rol)>(
            @"SELECT e.Id, e.NombreCompleto, e.Rfc, e.Nss,
                     (SELECT STRING_AGG(c.Nombre, ', ')
                        FROM dbo.ExpedientesDeptos d
                        JOIN dbo.DepartamentosCatalogo c ON c.Id = d.IdDepartamento
                       WHERE d.IdExpediente = e.Id) AS Deptos,
                     (SELECT TOP 1 s.MensajeError FROM dbo.SucursalCatalogo s
                       WHERE s.IdExpediente = e.Id AND s.TipoOperacion = 'altaUnificado' AND s.Estado = 'error'
                       ORDER BY s.Id DESC) AS Bloqueo,
                     (SELECT TOP 1 s.CategoriaWorkforce FROM dbo.SucursalCatalogo s
                       WHERE s.IdExpediente = e.Id AND s.TipoOperacion = 'altaUsuarioWorkforce'
                         AND s.Estado = 'completado'
                       ORDER BY s.Id DESC) AS Rol
             FROM dbo.ExpedientesEmpleados e
             WHERE e.CodigoNomina IS NULL
             ORDER BY e.NombreCompleto");

    /// <summary>
    /// Runs the same UPDATE as GuardarCodigoNominaAsync. It likewise replaces any existing code and
    /// does not touch the audit columns.
    /// </summary>
    public static Task<int> VincularCodigoAsync(IDbConnection db, IDbTransaction tx, int id, string codigo) =>
        db.ExecuteAsync(
            @"UPDATE dbo.ExpedientesEmpleados SET CodigoNomina = @c WHERE Id = @id",
            new { c = codigo, id }, tx);

    /// <summary>Id, CURP, RFC y NSS de cada expediente, para que el trabajador
    /// no tenga que escribirlos cuando lo dan de alta en una sucursal: ya están
    /// en su expediente.</summary>
    public static Task<IEnumerable<(int Id, string? Curp, string? Rfc, string? Nss)>> IdentificadoresAsync(IDbConnection db) =>
        db.QueryAsync<(int Id, string? Curp, string? Rfc, string? Nss)>(
            @"SELECT Id, Curp, Rfc, Nss FROM dbo.ExpedientesEmpleados");

    /// <summary>
    /// Códigos de nómina que ya existen en los expedientes.
    /// </summary>
    public static Task<IEnumerable<string>> CodigosNominaAsync(IDbConnection db, IDbTransaction tx) =>
        db.QueryAsync<string>(
            @"SELECT CodigoNomina FROM dbo.ExpedientesEmpleados WHERE CodigoNomina IS NOT NULL",
            transaction: tx);

    /// <summary>
    /// Escribe el código de nómina en el expediente SI todavía está vacío.
    /// No sobrescribe: si ya traía un código es porque el editor lo capturó o
    /// lo validó.
    /// </summary>
    public static Task<int> LigarCodigoAsync(IDbConnection db, IDbTransaction tx, int id, string codigo, string usuario) =>
        db.ExecuteAsync(
            @"UPDATE dbo.ExpedientesEmpleados
SET CodigoNomina = @c, FechaModificacion = SYSUTCDATETIME(), UsuarioModificacion = @u
WHERE Id = @id AND (CodigoNomina IS NULL OR LTRIM(RTRIM(CodigoNomina)) = '')",
            new { c = codigo, id, u = usuario }, tx);

    /// <summary>Inserta una fila importada solo si su código no existía.</summary>
    public static Task<int> InsertarImportadoAsync(IDbConnection db, IDbTransaction tx, object fila) =>
        db.ExecuteAsync(
            @"IF NOT EXISTS (SELECT 1 FROM dbo.ExpedientesEmpleados WHERE CodigoNomina = @CODIGO)
BEGIN
    INSERT INTO dbo.ExpedientesEmpleados
      (CodigoNomina, NombreCompleto, Curp, Rfc, Nss, CodigoPostal, FechaIngreso, SalarioDiario, Sdi,
       Periodicidad, Puesto, Entidad, Estatus, UsuarioModificacion, Centro, Turno)
    VALUES
      (@CODIGO, @NOMBRE, @CURP, @RFC, @NSS, @CP, @INGRESO, @SALARIO, @SDI,
       @PERIODICIDAD, @PUESTO, @ENTIDAD, @ESTATUS, 'importador', @CENTRO, @TURNO);
END", fila, tx);

    /// <summary>
    /// T must have members whose names match these column aliases. Departamento is the record's
    /// free-text field, while DeptosCatalogo and NDeptos come from the ExpedientesDeptos links to
    /// the department catalogue. EstadoAlta is the Estado of the SucursalCatalogo row with the
    /// highest Id for the record, whatever its operation type, or NULL when there is none. Only
    /// records that have a payroll code are returned, ordered by that code.
    /// </summary>
    public static Task<IEnumerable<T>> LigadosResumenAsync<T>(IDbConnection db) =>
        db.QueryAsync<T>(
            @"SELECT e.Id, e.CodigoNomina, e.NombreCompleto, e.Nss, e.Curp, e.Estatus,
       e.SalarioDiario, e.Departamento,
       (SELECT STRING_AGG(c.Nombre, ', ') FROM dbo.ExpedientesDeptos d
         JOIN dbo.DepartamentosCatalogo c ON c.Id = d.IdDepartamento
        WHERE d.IdExpediente = e.Id) AS DeptosCatalogo,
       (SELECT COUNT(*) FROM dbo.ExpedientesDeptos d WHERE d.IdExpediente = e.Id) AS NDeptos,
       CAST(CASE WHEN r.IdExpediente IS NULL THEN 0 ELSE 1 END AS BIT) AS TieneRecibo,
       (SELECT TOP 1 Estado FROM dbo.SucursalCatalogo s WHERE s.IdExpediente = e.Id ORDER BY Id DESC) AS EstadoAlta
FROM dbo.ExpedientesEmpleados e
OUTER APPLY (SELECT TOP 1 x.IdExpediente FROM dbo.ExpedientesRecibos x WHERE x.IdExpediente = e.Id AND x.Tipo = 'nomina') r
WHERE e.CodigoNomina IS NOT NULL
ORDER BY e.CodigoNomina");

    /// <summary>
    /// Expedientes ligados a un código de nómina, dentro de la transacción.
    /// </summary>
    public static Task<IEnumerable<T>> LigadosAsync<T>(IDbConnection db, IDbTransaction tx) =>
        db.QueryAsync<T>(
            @"SELECT CodigoNomina, CURP, RFC, NSS, Departamento
FROM dbo.ExpedientesEmpleados WHERE CodigoNomina IS NOT NULL
ORDER BY CodigoNomina", transaction: tx);

    /// <summary>
    /// Solo escribe el departamento de la carga si el expediente todavia no
    /// tiene uno: no pisa nada capturado a mano.
    /// </summary>
    public static Task<int> ActualizarDepartamentoAsync(IDbConnection db, IDbTransaction tx, int id, string departamento, string usuario) =>
        db.ExecuteAsync(
            @"UPDATE dbo.ExpedientesEmpleados
SET Departamento = @dep, FechaModificacion = SYSUTCDATETIME(), UsuarioModificacion = @u
WHERE Id = @id AND (Departamento IS NULL OR Departamento = '')",
            new { dep = departamento, id, u = usuario }, tx);

    /// <summary>
    /// El expediente entra al centro del archivo si todavia no tiene uno.
    /// </summary>
    public static Task<int> AsignarCentroSiVacioAsync(IDbConnection db, IDbTransaction tx, int id, int centro, string usuario) =>
        db.ExecuteAsync(
            @"UPDATE dbo.ExpedientesEmpleados
SET Centro = @cid, FechaModificacion = SYSUTCDATETIME(), UsuarioModificacion = @u
WHERE Id = @id AND Centro IS NULL",
            new { cid = centro, id, u = usuario }, tx);

    /// <summary>
    /// Igual que el del departamento: la carga no pisa un turno que ya se
    /// haya corregido a mano.
    /// </summary>
    public static Task<int> AsignarTurnoSiVacioAsync(IDbConnection db, IDbTransaction tx, int id, int turno, string usuario) =>
        db.ExecuteAsync(
            @"UPDATE dbo.ExpedientesEmpleados
SET Turno = @tid, FechaModificacion = SYSUTCDATETIME(), UsuarioModificacion = @u
WHERE Id = @id AND Turno IS NULL",
            new { tid = turno, id, u = usuario }, tx);

    /// <summary>
    /// Se filtra por estatus y llegan todas las columnas: lo que no viene
    /// en la query el exporter lo deja en vacío.
    /// </summary>
    public static Task<IEnumerable<T>> ParaExportarAsync<T>(IDbConnection db, string estatus) =>
        db.QueryAsync<T>(@"
SELECT Id, CodigoNomina, NombreCompleto, Curp, Rfc, Nss, CodigoPostal, Correo, Telefono,
       FechaIngreso, SalarioDiario, Sdi, Periodicidad, Puesto, Departamento, Entidad,
       Riesgo, DiasSemana, TipoTrabajador, TipoSalario, Umf, Estatus, FechaBaja, Notas
FROM dbo.ExpedientesEmpleados
WHERE (@estatus = 'todos' OR Estatus = @estatus)
ORDER BY NombreCompleto", new { estatus });

    /// <summary>
    /// Ids de los activos del centro, para sacar los gafetes en lote.
    /// Con pendientes solo se incluyen los que todavía no tienen fotografía.
    /// </summary>
    public static Task<IEnumerable<int>> ActivosParaGafeteAsync(IDbConnection db, int centro, bool pendientes) =>
        db.QueryAsync<int>(@"
SELECT Id FROM dbo.ExpedientesEmpleados
WHERE Estatus = 'vigente' AND Centro = @centro
  AND (@pendientes = 0 OR NOT EXISTS (
        SELECT 1 FROM dbo.ExpedientesFotografias f
        WHERE f.IdExpediente = ExpedientesEmpleados.Id))
ORDER BY Id",
            new { centro, pendientes });
}
