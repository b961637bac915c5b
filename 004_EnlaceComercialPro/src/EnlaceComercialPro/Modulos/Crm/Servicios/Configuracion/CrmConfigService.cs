/*
 * Reads and writes the text settings of the Crm_Config table in the active company's database,
 * using Dapper on connections opened by the injected context. Reads go through CrmCache under the
 * database name and the key "CrmConfig:" plus the setting key. GetBoolAsync builds on GetAsync.
 * SetAsync upserts the row and then drops that cache entry, so the next read goes back to the
 * table.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion
{
    /// <summary>
    /// Servicio de configuracion del modulo CRM. Lee y escribe la tabla
    /// Crm_Config en la BD de la empresa activa usando Dapper directamente
    /// sobre la conexion del CrmDbContext. Las lecturas pasan por CrmCache y
    /// cada escritura invalida la entrada de su clave.
    /// </summary>
    public class CrmConfigService : ICrmConfigService
    {
        private readonly ICrmDbContext _db;

        public CrmConfigService(ICrmDbContext db)
        {
            _db = db;
        }

        public async Task<string> GetAsync(string clave)
        {
            // The single value is wrapped in a one-element string array, and that element is null
            // when no row matches the key.
            var resultado = await CrmCache.GetOrAddCatalogoAsync<string[]>(_db.DatabaseName, "CrmConfig:" + clave, async () =>
            {
                using var conn = _db.OpenConnection();
                var valor = await conn.QueryFirstOrDefaultAsync<string>(
                    "SELECT [valor] FROM [Crm_Config] WHERE [Clave] = @Clave", new { clave });
                return new[] { valor };
            });

            return resultado != null && resultado.Length > 0 ? resultado[0] : null;
        }

        public async Task<bool> GetBoolAsync(string clave, bool porDefecto = false)
        {
            var valor = await GetAsync(clave);
            if (valor is null)
            {
                return porDefecto;
            }
            // Solo un texto "verdadero" reconocible vuelve true; cualquier
            // otro texto vuelve false.
            valor = valor.Trim().ToLowerInvariant();
            // For example, " 1 " becomes "1" and returns true, while " Yes" becomes "yes", which
            // is not in the list, so it returns false.
            return valor == "true" || valor == "1" || valor == "si"
                || valor == "sí" || valor == "verdadero";
        }

        public async Task SetAsync(string clave, string valor, string usuario)
        {
            using var conn = _db.OpenConnection();
            // MERGE updates the row for the key or inserts one, so repeated calls keep one row per
            // key, and only the update path sets Actualizado.
            await conn.ExecuteAsync(@"
MERGE [Crm_Config] AS destino
USING (SELECT @Clave AS Clave) AS origen ON destino.[Clave] = origen.[Clave]
WHEN MATCHED THEN
  UPDATE SET [valor] = @valor, [usuario] = @usuario, [Actualizado] = GETDATE()
WHEN NOT MATCHED THEN
  INSERT ([Clave], [valor], [usuario])
  VALUES (@Clave, @valor, @usuario);",
                new { clave, valor, usuario });
            // If ExecuteAsync throws, this line never runs and the old cached value stays.
            CrmCache.Invalidar(_db.DatabaseName, "CrmConfig:" + clave);
        }
    }
}
