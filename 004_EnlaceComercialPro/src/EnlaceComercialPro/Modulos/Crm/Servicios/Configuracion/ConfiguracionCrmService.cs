/*
 * Reads and writes the CRM configuration catalogues (stages, closing reasons, activity templates
 * and approval rules) through Dapper. Each method opens its own connection from the injected
 * context, and the using declaration disposes it when the method returns. Every Guardar method
 * inserts when the incoming Id is zero or negative and returns the new Id from the insert's scalar
 * result; otherwise it updates and returns the given Id. Stage inserts first build a unique key,
 * and deactivating or deleting a stage first checks for opportunities, throwing before any write.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;

// Implementación CRUD de catálogos de configuración CRM (etapas, motivos,
// plantillas, reglas).
public partial class ConfiguracionCrmService : IConfiguracionCrmService
{
    /// <summary>
    /// Shared context; only connections and CambioSaveChange are taken from it.
    /// </summary>
    private readonly ICrmDbContext _db;
    public ConfiguracionCrmService(ICrmDbContext db) { _db = db; }

    // ============================= ETAPAS =============================
    public async Task<IEnumerable<EtapaCrmDto>> ListarEtapasAsync(bool soloActivas = true)
    {
        using var c = _db.OpenConnection();
        // The active-stage filter is appended only when soloActivas is true, so false returns
        // every stage.
        string sql = $@"SELECT {COLS_ETAPA} FROM {TABLA_ETAPA}{(soloActivas ? EtapaActiva : "")} ORDER BY {ORDER_ETAPAS}";
        return await c.QueryAsync<EtapaCrmDto>(sql);
    }

    public async Task<int> GuardarEtapaAsync(EtapaCrmDto e)
    {
        using var c = _db.OpenConnection();
        if (e.IdEtapa <= 0)
        {
            // La clave de negocio se genera automáticamente a partir del nombre,
            // evitando que el usuario la introduzca manualmente.
            string clave = GenerarClaveEtapa(e.Nombre);
            // Reads every existing key so the new one can be made unique before inserting.
            var existentes = await c.QueryAsync<string>($"SELECT {COL_ETAPA_CLAVE} FROM {TABLA_ETAPA}");
            // Blank keys are dropped and comparison is ordinal, so "CIERRE" and "Cierre" count as
            // different keys.
            HashSet<string> existe = existentes.Where(x => !string.IsNullOrWhiteSpace(x)).ToHashSet(StringComparer.Ordinal);
            string claveUnica = clave; int sufijo = 2;
            while (existe.Contains(claveUnica)) claveUnica = $"{clave}_{sufijo++}";
            // The generated key is sent as the Estatus parameter; the user never supplies it.
            int nuevoId = await c.ExecuteScalarAsync<int>(InsertarEtapaSql, new { e.Nombre, e.Probabilidad, e.Orden, e.EsGanada, e.EsPerdida, e.ColorHex, e.Activo, Estatus = claveUnica, e.SlaDias });
            // Stage writes report change code 5 after the insert or update succeeds.
            _db.CambioSaveChange(_db.DatabaseName, 5);
            return nuevoId;
        }
        // The opportunity check runs only when the stage is being deactivated, and before the
        // update. If it throws, the row is left unchanged.
        if (!e.Activo)
            await ValidarEtapaSinOportunidadesAsync(c, e.IdEtapa);
        await c.ExecuteAsync(ActualizarEtapaSql, e);
        _db.CambioSaveChange(_db.DatabaseName, 5);
        return e.IdEtapa;   // En actualización se devuelve el mismo Id.
    }

    private static string GenerarClaveEtapa(string nombre)
    {
        // Null or blank names fall back to ETAPA, which the suffix loop can turn into ETAPA_2.
        if (string.IsNullOrWhiteSpace(nombre)) return "ETAPA";
        // Normaliza el nombre a una clave estable: mayúsculas, sin acentos ni caracteres especiales.
        string sinAcentos = nombre.Trim().ToUpperInvariant()
            .Normalize(System.Text.NormalizationForm.FormD);
        var sb = new System.Text.StringBuilder();
        foreach (char ch in sinAcentos)
        {
            var cat = System.Globalization.CharUnicodeInfo.GetUnicodeCategory(ch);
            if (cat == System.Globalization.UnicodeCategory.NonSpacingMark) continue;   // acento
            // Any non-alphanumeric character, spaces included, becomes an underscore.
            sb.Append(char.IsLetterOrDigit(ch) ? ch : '_');
        }
        // Collapses runs of underscores and strips them from the ends. For example, "¿Cierre?"
        // becomes _CIERRE_ and then CIERRE.
        string limpia = System.Text.RegularExpressions.Regex.Replace(sb.ToString(), @"_+", "_").Trim('_');
        // A name made only of symbols, such as "---", ends up empty and falls back to ETAPA.
        if (limpia.Length == 0) limpia = "ETAPA";
        // Keys are cut to 40 characters and re-trimmed, so a cut that lands after an underscore
        // drops it.
        return limpia.Length > 40 ? limpia[..40].Trim('_') : limpia;
    }

    public async Task EliminarEtapaAsync(int id)
    {
        using var c = _db.OpenConnection();
        // No se permite borrar una etapa que todavía tiene oportunidades.
        await ValidarEtapaSinOportunidadesAsync(c, id);
        await c.ExecuteAsync(ELIMINAR_ETAPA, new { id });
        _db.CambioSaveChange(_db.DatabaseName, 5);
    }

    private static async Task ValidarEtapaSinOportunidadesAsync(System.Data.IDbConnection c, int idEtapa)
    {
        int total = await c.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM CrmOportunidades WHERE IdEtapa = @idEtapa", new { idEtapa });
        // Any opportunity still on the stage aborts the caller with ArgumentException. The message
        // carries the count and uses singular or plural wording to match.
        if (total > 0)
            throw new ArgumentException($"La etapa tiene {total} oportunidad{(total == 1 ? "" : "es")} asociada(s); muévalas a otra etapa antes de continuar.");
    }

    // ============================ MOTIVOS =============================
    public async Task<IEnumerable<MotivoCierreDto>> ListarMotivosAsync(string? tipo = null, bool soloActivos = true)
    {
        using var c = _db.OpenConnection();
        // The type condition is added only when tipo is non-empty, joined with AND after the
        // active filter or with WHERE without it. The tipo parameter is still always passed to
        // the query.
        string sql = $@"SELECT {COLS_MOTIVO} FROM {TABLA_MOTIVO}{(soloActivos ? " WHERE Activo = 1" : "")}{(string.IsNullOrEmpty(tipo) ? "" : (soloActivos ? " AND " : " WHERE ") + condicionTipo)};";
        return await c.QueryAsync<MotivoCierreDto>(sql, new { tipo });
    }

    public async Task<int> GuardarMotivoAsync(MotivoCierreDto m)
    {
        using var c = _db.OpenConnection();
        if (m.IdMotivo <= 0)
        {
            int nuevoId = await c.ExecuteScalarAsync<int>(INSERTAR_MOTIVO, m);
            // Closing-reason writes report change code 6.
            _db.CambioSaveChange(_db.DatabaseName, 6);
            return nuevoId;
        }
        await c.ExecuteAsync(UPDATE_MOTIVO, m);
        _db.CambioSaveChange(_db.DatabaseName, 6);
        return m.IdMotivo;
    }

    public async Task EliminarMotivoAsync(int id)
    {
        using var c = _db.OpenConnection();
        await c.ExecuteAsync(DELETE_MOTIVO, new { id });
        _db.CambioSaveChange(_db.DatabaseName, 6);
    }

    // ============================ PLANTILLAS ==========================
    public async Task<IEnumerable<PlantillaActividadDto>> ListarPlantillasActividadAsync(bool soloActivas = true)
    {
        using var c = _db.OpenConnection();
        string sql = $@"SELECT {COLS_PLANTILLA} FROM {TABLA_PLANTILLA}{(soloActivas ? " WHERE Activo = 1" : "")} ORDER BY {ORDER_PLANTILLA};";
        return await c.QueryAsync<PlantillaActividadDto>(sql);
    }

    public async Task<int> GuardarPlantillaActividadAsync(PlantillaActividadDto p)
    {
        using var c = _db.OpenConnection();
        if (p.IdPlantilla <= 0)
        {
            int nuevoId = await c.ExecuteScalarAsync<int>(INSERTAR_PLANTILLA, p);
            return nuevoId;
        }
        await c.ExecuteAsync(UPDATE_PLANTILLA, p);
        return p.IdPlantilla;
    }

    public async Task EliminarPlantillaActividadAsync(int id)
    {
        using var c = _db.OpenConnection();
        await c.ExecuteAsync(DELETE_PLANTILLA, new { id });
    }

    // ============================== REGLAS ============================
    public async Task<IEnumerable<AprobacionReglaDto>> ListarReglasAprobacionAsync(bool soloActivas = false)
    {
        using var c = _db.OpenConnection();
        // Unlike the other lists, rules default to soloActivas false, so inactive rules are
        // included unless asked otherwise.
        string sql = $@"SELECT {COLS_REGLA} FROM {TABLA_REGLA}{(soloActivas ? " WHERE Activo = 1" : "")} ORDER BY {ORDER_REGLA};";
        return await c.QueryAsync<AprobacionReglaDto>(sql);
    }

    public async Task<int> GuardarReglaAprobacionAsync(AprobacionReglaDto r)
    {
        using var c = _db.OpenConnection();
        if (r.IdRegla <= 0)
        {
            int nuevoId = await c.ExecuteScalarAsync<int>(INSERTAR_REGLA, r);
            return nuevoId;
        }
        await c.ExecuteAsync(UPDATE_REGLA, r);
        return r.IdRegla;
    }

    public async Task EliminarReglaAprobacionAsync(int id)
    {
        using var c = _db.OpenConnection();
        await c.ExecuteAsync(DELETE_REGLA, new { id });
    }
}
