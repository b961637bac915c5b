/*
 * Runs one SQL statement per method through Dapper on a caller-supplied IDbConnection, keeping no
 * shared state, to manage trucks (Tms_Unidad) and drivers (Tms_Operador), link them to trips, and
 * read addresses, locations and vehicles by plate. Retiring a truck or driver only sets its active
 * flag to 0, and the count methods show how many trips or draft settlements still reference that
 * row. PropagarOperadorAViajesAsync copies driver data from the stored row, not from the passed
 * object, so it must run after ActualizarOperadorAsync has saved. The delivery-address query sorts
 * its candidate rows by CIDDOMICILIO, so a row with code 3 is taken ahead of one with 5 or 6. The
 * plate lookup expects input that is already uppercased, trimmed and free of hyphens.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

/// <summary>
/// Acceso a datos de flotilla TMS: unidades (camiones) y operadores (choferes), tablas dbo.Tms_Unidad
/// y dbo.Tms_Operador. Alta, edición y baja lógica; asignación al viaje, domicilios de cliente y
/// ubicaciones.
/// </summary>
public static class TmsFlotillaDatos
{
    // ----------------------------------------------------------- unidades (camiones)

    /// <summary>Listado de unidades, ordenado por código.</summary>
    public static async Task<List<TmsUnidad>> UnidadesAsync(IDbConnection db, bool soloActivas)
    {
        // When soloActivas is true, only rows with UnidadActiva = 1 are listed. A truck retired by
        // BajaUnidadAsync, or set inactive through ActualizarUnidadAsync, therefore drops out of
        // the list. When soloActivas is false the clause is empty and retired trucks are listed as
        // well. This literal is the only text interpolated into the SQL below, so the query is
        // sent without parameters.
        var where = soloActivas ? "WHERE u.UnidadActiva = 1" : "";
        // Each row carries Viajes, a correlated count of every Tms_Viaje row that points at the
        // truck. It has no status filter, so it matches what ViajesVivosDeUnidadAsync returns for
        // a single id. Rows sort by ClaveUnidad and fall back to Descripcion only when the code is
        // NULL. For example, trucks with codes 'A1' and 'C2' and a NULL-code truck described as
        // 'B' come back as A1, B, C2. TmsCamionId is read here, but neither the insert nor the
        // update in this class writes it.
        var sql = $@"
            SELECT u.UnidadId, u.ClaveUnidad, u.Descripcion, u.Placas, u.RemolquePlacas,
                   u.Marca, u.Modelo, u.Anio, u.NumeroSerie, u.NumeroMotor,
                   u.NumeroEconomico, u.NumeroImei, u.TipoMotor, u.TipoTransmision,
                   u.UnidadActiva, u.Notas, u.FechaCreacion, u.CreadoPor, u.TmsCamionId,
                   (SELECT COUNT(*) FROM dbo.Tms_Viaje v WHERE v.UnidadId = u.UnidadId) AS Viajes
            FROM dbo.Tms_Unidad u
            {where}
            ORDER BY ISNULL(u.ClaveUnidad, u.Descripcion);";
        // Dapper maps each column to the TmsUnidad member of the same name, so the Viajes alias
        // needs a matching property or the count is dropped without error. The SQL ORDER BY fixes
        // the list order. ToList materialises the rows and gives an empty list, not null, when no
        // truck matches the filter.
        return (await db.QueryAsync<TmsUnidad>(sql)).ToList();
    }

    /// <summary>Lee una unidad por id, o null si no existe.</summary>
    public static Task<TmsUnidad?> UnidadAsync(IDbConnection db, int id) => db.QueryFirstOrDefaultAsync<TmsUnidad>(
        @"SELECT UnidadId, ClaveUnidad, Descripcion, Placas, RemolquePlacas,
                 Marca, Modelo, Anio, NumeroSerie, NumeroMotor,
                 NumeroEconomico, NumeroImei, TipoMotor, TipoTransmision,
                 UnidadActiva, Notas, FechaCreacion, CreadoPor, TmsCamionId
          FROM dbo.Tms_Unidad WHERE UnidadId = @id;", new { id });

    /// <summary>Actualiza los campos editables de una unidad (no identidad ni auditoría de alta).</summary>
    public static Task ActualizarUnidadAsync(IDbConnection db, TmsUnidad u) => db.ExecuteAsync(@"
        UPDATE dbo.Tms_Unidad
        SET ClaveUnidad=@ClaveUnidad, Descripcion=@Descripcion, Placas=@Placas,
            RemolquePlacas=@RemolquePlacas, Marca=@Marca, Modelo=@Modelo, Anio=@Anio,
            NumeroSerie=@NumeroSerie, NumeroMotor=@NumeroMotor, NumeroEconomico=@NumeroEconomico,
            NumeroImei=@NumeroImei, TipoMotor=@TipoMotor, TipoTransmision=@TipoTransmision,
            UnidadActiva=@UnidadActiva, Notas=@Notas
        WHERE UnidadId=@UnidadId;", u);

    /// <summary>Alta manual de una unidad. Devuelve el nuevo <c>UnidadId</c>.</summary>
    public static Task<int> InsertarUnidadAsync(IDbConnection db, TmsUnidad u) => db.ExecuteScalarAsync<int>(@"
        INSERT INTO dbo.Tms_Unidad (ClaveUnidad, Descripcion, Placas, RemolquePlacas, Marca, Modelo, Anio,
                                    NumeroSerie, NumeroMotor, NumeroEconomico, NumeroImei, TipoMotor,
                                    TipoTransmision, UnidadActiva, Notas, CreadoPor)
        VALUES (@ClaveUnidad, @Descripcion, @Placas, @RemolquePlacas, @Marca, @Modelo, @Anio, @NumeroSerie,
                @NumeroMotor, @NumeroEconomico, @NumeroImei, @TipoMotor, @TipoTransmision, @UnidadActiva,
                @Notas, @CreadoPor);
        SELECT CAST(SCOPE_IDENTITY() AS INT);", u);

    /// <summary>Baja lógica de la unidad (sigue consultable en los viajes que la referencian).</summary>
    public static Task<int> BajaUnidadAsync(IDbConnection db, int id) =>
        db.ExecuteAsync("UPDATE dbo.Tms_Unidad SET UnidadActiva = 0 WHERE UnidadId = @id;", new { id });

    /// <summary>Cuántos viajes referencian a esta unidad (para confirmar antes de dar de baja).</summary>
    public static Task<int> ViajesVivosDeUnidadAsync(IDbConnection db, int id) => db.ExecuteScalarAsync<int>(
        "SELECT COUNT(*) FROM dbo.Tms_Viaje WHERE UnidadId = @id;", new { id });

    // ----------------------------------------------------------- operadores (choferes)

    /// <summary>Listado de operadores, ordenado por nombre.</summary>
    public static async Task<List<TmsOperador>> OperadoresAsync(IDbConnection db, bool soloActivas)
    {
        // This works the same way as the truck filter. True keeps only OperadorActivo = 1, which
        // hides drivers retired by BajaOperadorAsync or deactivated through
        // ActualizarOperadorAsync, and false lists every driver. The interpolated clause is always
        // one of these two literals, and the query takes no parameters.
        var where = soloActivas ? "WHERE o.OperadorActivo = 1" : "";
        // Viajes counts every trip whose OperadorId is this driver, the same figure
        // ViajesVivosDeOperadorAsync gives for one id. It does not include draft settlements,
        // which LiquidacionesBorradorDeOperadorAsync counts separately by joining settlement,
        // settlement-trip and trip rows. That join yields one row per linked trip, so a single
        // draft holding two of the driver's trips adds 2. Drivers sort by Nombre alone, so drivers
        // who share a name have no set order among themselves. TmsChoferId is selected here, but
        // the insert and update in this class never write it.
        var sql = $@"
            SELECT o.OperadorId, o.Nombre, o.Telefono, o.Email, o.OperadorActivo, o.Notas,
                   o.FechaCreacion, o.CreadoPor, o.TmsChoferId,
                   (SELECT COUNT(*) FROM dbo.Tms_Viaje v WHERE v.OperadorId = o.OperadorId) AS Viajes
            FROM dbo.Tms_Operador o
            {where}
            ORDER BY o.Nombre;";
        // Each call returns a new list, empty when no driver matches the filter. The OperadorId
        // values in it are the ids AsignarUnidadOperadorAsync writes onto a trip.
        // OperadorActivoExisteAsync can recheck that an id is still active before the assignment,
        // because a driver may be retired after this list was read.
        return (await db.QueryAsync<TmsOperador>(sql)).ToList();
    }

    /// <summary>Lee un operador por id, o null si no existe.</summary>
    public static Task<TmsOperador?> OperadorAsync(IDbConnection db, int id) => db.QueryFirstOrDefaultAsync<TmsOperador>(
        @"SELECT OperadorId, Nombre, Telefono, Email, OperadorActivo, Notas, FechaCreacion, CreadoPor, TmsChoferId
          FROM dbo.Tms_Operador WHERE OperadorId = @id;", new { id });

    /// <summary>Actualiza los campos editables de un operador (no identidad ni auditoría de alta).</summary>
    public static Task ActualizarOperadorAsync(IDbConnection db, TmsOperador o) => db.ExecuteAsync(@"
        UPDATE dbo.Tms_Operador
        SET Nombre=@Nombre, Telefono=@Telefono, Email=@Email, OperadorActivo=@OperadorActivo, Notas=@Notas
        WHERE OperadorId=@OperadorId;", o);

    /// <summary>Propaga los datos del operador a los viajes que lo referencian.</summary>
    public static Task PropagarOperadorAViajesAsync(IDbConnection db, TmsOperador o) => db.ExecuteAsync(@"
        UPDATE v SET v.NombreOperador = o.Nombre, v.TelefonoOperador = o.Telefono,
                     v.EmailOperador = o.Email, v.RoadtecActivo = o.OperadorActivo
        FROM dbo.Tms_Viaje v JOIN dbo.Tms_Operador o ON o.OperadorId = v.OperadorId
        WHERE v.OperadorId = @OperadorId;", o);

    /// <summary>Alta manual de un operador. Devuelve el nuevo <c>OperadorId</c>.</summary>
    public static Task<int> InsertarOperadorAsync(IDbConnection db, TmsOperador o) => db.ExecuteScalarAsync<int>(@"
        INSERT INTO dbo.Tms_Operador (Nombre, Telefono, Email, OperadorActivo, Notas, CreadoPor)
        VALUES (@Nombre, @Telefono, @Email, @OperadorActivo, @Notas, @CreadoPor);
        SELECT CAST(SCOPE_IDENTITY() AS INT);", o);

    /// <summary>Baja lógica del operador.</summary>
    public static Task<int> BajaOperadorAsync(IDbConnection db, int id) =>
        db.ExecuteAsync("UPDATE dbo.Tms_Operador SET OperadorActivo = 0 WHERE OperadorId = @id;", new { id });

    /// <summary>Cuántos viajes referencian a este operador.</summary>
    public static Task<int> ViajesVivosDeOperadorAsync(IDbConnection db, int id) => db.ExecuteScalarAsync<int>(
        "SELECT COUNT(*) FROM dbo.Tms_Viaje WHERE OperadorId = @id;", new { id });

    /// <summary>Cuántas liquidaciones BORRADOR siguen apuntando a este operador.</summary>
    public static Task<int> LiquidacionesBorradorDeOperadorAsync(IDbConnection db, int id) => db.ExecuteScalarAsync<int>(@"
        SELECT COUNT(*)
        FROM dbo.Tms_Liquidacion l
        INNER JOIN dbo.Tms_Liquidacion_Viaje lv ON lv.LiquidacionId = l.LiquidacionId
        INNER JOIN dbo.Tms_Viaje v ON v.ViajeId = lv.ViajeId
        WHERE l.Estatus = 'BORRADOR' AND v.OperadorId = @id;", new { id });

    // ----------------------------------------------------------- guardas

    /// <summary>¿El id es una unidad activa?</summary>
    public static async Task<bool> UnidadActivaExisteAsync(IDbConnection db, int u) => await db.ExecuteScalarAsync<int>(
        "SELECT COUNT(*) FROM dbo.Tms_Unidad WHERE UnidadId = @u AND UnidadActiva = 1;", new { u }) > 0;

    /// <summary>¿El id es un operador activo?</summary>
    public static async Task<bool> OperadorActivoExisteAsync(IDbConnection db, int o) => await db.ExecuteScalarAsync<int>(
        "SELECT COUNT(*) FROM dbo.Tms_Operador WHERE OperadorId = @o AND OperadorActivo = 1;", new { o }) > 0;

    // ----------------------------------------------------------- asignación al viaje

    /// <summary>Asigna la unidad y el operador a un viaje.</summary>
    public static Task<int> AsignarUnidadOperadorAsync(IDbConnection db, int viajeId, int? u, int? o) => db.ExecuteAsync(
        "UPDATE dbo.Tms_Viaje SET UnidadId = @u, OperadorId = @o WHERE ViajeId = @id;",
        new { id = viajeId, u, o });

    /// <summary>Asigna la ubicación destino (Tms_Ubicaciones) a un viaje.</summary>
    public static Task<int> AsignarUbicacionDestinoAsync(IDbConnection db, int viajeId, long? u) => db.ExecuteAsync(
        "UPDATE dbo.Tms_Viaje SET UbicacionDestinoId = @u WHERE ViajeId = @id;", new { id = viajeId, u });

    // ----------------------------------------------------------- domicilios de cliente

    /// <summary>Domicilio fiscal de un cliente, o null si no tiene.</summary>
    public static Task<TmsDomicilioCliente?> DomicilioFiscalClienteAsync(IDbConnection db, long beid) =>
        db.QueryFirstOrDefaultAsync<TmsDomicilioCliente>(@"
            SELECT CALLE AS CALLE, NUMEXTERIOR AS NUMEXTERIOR, NUMINTERIOR AS NUMINTERIOR, COLONIA AS COLONIA, CIUDAD AS CIUDAD,
                   ESTADO AS ESTADO, CODPOSTAL AS CODPOSTAL, PAIS AS PAIS, REFERENCIA AS REFERENCIA
            FROM dbo.admDomicilios WHERE CIDCATALOGOEMPRESA = @beid AND CIDDOMICILIO = 1;", new { beid });

    /// <summary>Domicilio de entrega del cliente, o null si no tiene.</summary>
    public static Task<TmsDomicilioCliente?> DomicilioEntregaClienteAsync(IDbConnection db, long beid) =>
        db.QueryFirstOrDefaultAsync<TmsDomicilioCliente>(@"
            SELECT TOP 1 CALLE AS CALLE, NUMEXTERIOR AS NUMEXTERIOR, NUMINTERIOR AS NUMINTERIOR, COLONIA AS COLONIA, CIUDAD AS CIUDAD,
                   ESTADO AS ESTADO, CODPOSTAL AS CODPOSTAL, PAIS AS PAIS, REFERENCIA AS REFERENCIA
            FROM dbo.admDomicilios
            WHERE CIDCATALOGOEMPRESA = @beid AND CIDDOMICILIO = 3
            UNION ALL
            SELECT TOP 1 CALLE AS CALLE, NUMEXTERIOR AS NUMEXTERIOR, NUMINTERIOR AS NUMINTERIOR, COLONIA AS COLONIA, CIUDAD AS CIUDAD,
                   ESTADO AS ESTADO, CODPOSTAL AS CODPOSTAL, PAIS AS PAIS, REFERENCIA AS REFERENCIA
            FROM dbo.admDomicilios WHERE CIDCATALOGOEMPRESA = @beid AND CIDDOMICILIO IN (5, 6)
            ORDER BY CIDDOMICILIO;", new { beid });

    /// <summary>Una ubicación TMS (catálogo <c>Tms_Ubicaciones</c>) por id, o null si no existe.</summary>
    public static Task<TmsUbicacionCcp?> UbicacionCcpAsync(IDbConnection db, long ubicacionId) =>
        db.QueryFirstOrDefaultAsync<TmsUbicacionCcp>(@"
            SELECT UbicacionId, KeyCcp, Nombre, Ciudad, Estado
            FROM dbo.Tms_Ubicaciones WHERE UbicacionId = @id;", new { id = ubicacionId });

    /// <summary>Catálogo de ubicaciones TMS enlazadas a un domicilio, ordenado por nombre.</summary>
    public static async Task<List<TmsUbicacionCcp>> UbicacionesCcpConDomicilioAsync(IDbConnection db) =>
        (await db.QueryAsync<TmsUbicacionCcp>(
            "SELECT UbicacionId, KeyCcp, Nombre, Ciudad, Estado FROM dbo.Tms_Ubicaciones WHERE KeyCcp IS NOT NULL ORDER BY Nombre;")).ToList();

    // ----------------------------------------------------------- vehículos BriteVex

    /// <summary>
    /// Ids de productos BriteVex de tipo vehículo cuya placa normalizada coincide con la dada.
    /// </summary>
    public static async Task<List<long>> VehiculosLorlerelPorPlacaAsync(IDbConnection db, string placaNormalizada) =>
        (await db.QueryAsync<long>(@"
            SELECT DISTINCT p.CIDPRODUCTO
            FROM dbo.admProductos p
            WHERE UPPER(TRIM(REPLACE(p.CCLAVESAT, '-', ''))) = @p
              AND p.CIDVALORCLASIFICACION1 = 29;", new { p = placaNormalizada })).ToList();
}
