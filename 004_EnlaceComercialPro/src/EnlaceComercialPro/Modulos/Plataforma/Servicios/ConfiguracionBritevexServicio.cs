/*
 * Serves the accounting integration configuration over the company's SQL Server database. Each
 * public method opens its own connection from the company context, runs a query text from
 * TextosConfiguracionBritevex, and returns shaped or raw rows. The two writers return an error
 * message or a result record instead of throwing for rejected input. Keys in
 * ReglasBritevexConfiguracion.LlavesInternasEng are sent to the parameter query and refused on
 * update. Each write is followed by an audit entry through RepositorioParametrosEng on the same
 * connection.
 */
using Dapper;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public sealed class ConfiguracionBritevexServicio
{
    private readonly ICompanyContext _empresa;
    private readonly ILogger<ConfiguracionBritevexServicio> _log;

    public ConfiguracionBritevexServicio(ICompanyContext empresa, ILogger<ConfiguracionBritevexServicio> log)
    {
        _empresa = empresa;
        _log = log;
    }

    /// <summary>
    /// Read on every call, so each connection targets whatever company the context currently
    /// resolves.
    /// </summary>
    private string Cadena => _empresa.ConnectionString;

    public async Task<List<object>> ParametrosAsync(string? search, int? moduleId, long[] ids, bool excluirSchemaInterno)
    {
        await using var conexion = new SqlConnection(Cadena);
        // The flag is sent as 1 or 0, and the internal key set is passed along so the query can
        // use it next to excluirSchemaInterno.
        IEnumerable<dynamic> lista = await conexion.QueryAsync(TextosConfiguracionBritevex.ConsultaParametros, new { @ids = ids.ToList(), search, moduleId, excluirSchemaInterno = (excluirSchemaInterno ? 1 : 0), @internas = ReglasBritevexConfiguracion.LlavesInternasEng.ToList() });
        return lista.Select(x => (object)new
        {
            // Null columns fall back to 0, empty text, "GENERIC" or false. bloqueado uses the same
            // internal-key test that makes ActualizarParametroAsync refuse an update.
            moduleParameterID = (long)x.ModuleParameterID,
            moduleId = (int)(x.ModuleId ?? 0),
            modulo = (string)(x.ModuleName ?? ""),
            seccion = (string)(x.Section ?? "GENERIC"),
            llave = (string)x.ParameterKey,
            caption = (string)x.Caption,
            valor = (string)x.Value,
            oculto = (bool)(x.Hide ?? false),
            userEditable = (bool)(x.UserEditable ?? false),
            customParam = (bool)(x.CustomParam ?? false),
            bloqueado = ReglasBritevexConfiguracion.LlavesInternasEng.Contains((string)x.ParameterKey ?? "")
        }).ToList();
    }

    public async Task<IEnumerable<object>> ModulosConParametrosAsync()
    {
        await using var conexion = new SqlConnection(Cadena);
        return (await conexion.QueryAsync(TextosConfiguracionBritevex.ConsultaModulosConParametros)).Select(x => (object)new
        {
            id = (int)x.ModuleId,
            nombre = (string)x.ModuleName,
            numParametros = (int)x.TotalParametros
        }).ToList();
    }

    public async Task<IEnumerable<object>> CatalogoDocumentosAsync()
    {
        await using var conexion = new SqlConnection(Cadena);
        return await conexion.QueryAsync(TextosConfiguracionBritevex.ConsultaCatalogoDocumentos);
    }

    public async Task<IEnumerable<object>> CuentasAfectablesAsync()
    {
        await using var conexion = new SqlConnection(Cadena);
        return await conexion.QueryAsync(TextosConfiguracionBritevex.ConsultaCuentasAfectables);
    }

    public async Task<List<object>> ModulosSdkActivosAsync()
    {
        await using var conexion = new SqlConnection(Cadena);
        // A missing setting becomes empty text. When ModulosProductoFinal finds no ids, the method
        // returns early without a second query.
        string valor = await conexion.ExecuteScalarAsync<string>(TextosConfiguracionBritevex.ConsultaModulosSdk) ?? "";
        List<int> list = ReglasBritevexConfiguracion.ParsearModulosSdk(valor);
        if (list.Count == 0)
        {
            return new List<object>();
        }
        IEnumerable<dynamic> filas = await conexion.QueryAsync(TextosConfiguracionBritevex.ConsultaModulosSdkActivos, new { activos = list });
        List<dynamic> modulos = filas.ToList();
        List<object> resultado = new List<object>();
        // Rows are emitted in the stored id order rather than the query's order. Ids with no
        // matching row are dropped, and a repeated id adds the same row twice.
        foreach (int id in list)
        {
            dynamic m = modulos.FirstOrDefault(r => r.ModuleId == id);
            if (m != null)
            {
                resultado.Add(m);
            }
        }
        return resultado;
    }

    public async Task<IEnumerable<object>> AlmacenesAsync()
    {
        await using var conexion = new SqlConnection(Cadena);
        // Passes no parameters and no transaction, with a 120-second command timeout instead of
        // the 30-second default.
        return await conexion.QueryAsync(TextosConfiguracionBritevex.ConsultaAlmacenes, null, null, 120);
    }

    public async Task<string?> GuardarModulosSdkAsync(List<int> ids, string usuario, string ip)
    {
        await using var conexion = new SqlConnection(Cadena);
        // An empty list skips validation and is saved as "[]", which clears the active modules.
        if (ids.Count > 0)
        {
            HashSet<int> conocidos = (await conexion.QueryAsync<int>(TextosConfiguracionBritevex.ConsultaModulosExistentes, new { ids })).ToHashSet();
            // With ids [1, 5, 9] and only 1 and 9 found, list is [5]. The message then names 5,
            // and nothing is saved.
            List<int> list = ids.Where((int i) => !conocidos.Contains(i)).ToList();
            if (list.Count > 0)
            {
                return string.Format(TextosConfiguracionBritevex.MensajeModulosInexistentes, string.Join(", ", list));
            }
        }
        // The old value is read before the write so the audit can hold both old and new JSON.
        string? anterior = await conexion.ExecuteScalarAsync<string>(TextosConfiguracionBritevex.ConsultaModulosSdk);
        string json = JsonSerializer.Serialize(ids);
        await conexion.ExecuteAsync(TextosConfiguracionBritevex.GuardarModulosSdk, new { json });
        // An audit failure is only logged as a warning. The modules stay saved and null (success)
        // is still returned.
        try
        {
            await RepositorioParametrosEng.RegistrarAuditoriaAsync(conexion, usuario, TextosConfiguracionBritevex.AccionModulosSdk, JsonSerializer.Serialize(new
            {
                anterior = anterior ?? "",
                nuevo = json
            }), ip);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, TextosConfiguracionBritevex.AvisoAuditoriaModulosSdk, Array.Empty<object>());
        }
        return null;
    }

    public async Task<ResultadoParametroEng> ActualizarParametroAsync(EngParamRequest req, string usuario)
    {
        await using var conexion = new SqlConnection(Cadena);
        // The current row is loaded first to check its key and to keep its old value and hide flag
        // for the audit.
        ParametroEng? act = await RepositorioParametrosEng.ObtenerParametroAsync(conexion, req.ModuleParameterID);
        if (act == null)
        {
            return new ResultadoParametroEng(Ok: false, TextosConfiguracionBritevex.MensajeParametroNoEncontrado);
        }
        string clave = act.ParameterKey ?? "";
        if (ReglasBritevexConfiguracion.LlavesInternasEng.Contains(clave))
        {
            return new ResultadoParametroEng(Ok: false, string.Format(TextosConfiguracionBritevex.MensajeLlaveInterna, clave));
        }
        // Zero affected rows is reported as not found. A null Valor is stored as empty text,
        // although the audit records req.Valor as sent.
        if (await RepositorioParametrosEng.ActualizarParametroAsync(conexion, req.ModuleParameterID, req.Valor ?? "", req.Oculto) == 0)
        {
            return new ResultadoParametroEng(Ok: false, TextosConfiguracionBritevex.MensajeParametroNoEncontrado);
        }
        // Unlike the module save, an audit failure here is not caught. It propagates after the
        // update has already been applied.
        await RepositorioParametrosEng.RegistrarAuditoriaAsync(conexion, usuario, TextosConfiguracionBritevex.AccionActualizarParametro, JsonSerializer.Serialize(new
        {
            clave,
            id = req.ModuleParameterID,
            anterior = act.Value,
            nuevo = req.Valor,
            oculto = act.Hide,
            ocultoNuevo = req.Oculto
        }));
        return new ResultadoParametroEng(Ok: true);
    }
}
