/*
 * Validates a supplier payload and forwards it to the bridge's create endpoint, answering with a
 * status code plus either an error body or the bridge's raw reply. GuardarAsync checks in a fixed
 * order: tax ID present and valid, company name, postal code, then for edits that the record is
 * editable and that no other supplier holds the tax ID. For a new supplier with a non-generic tax
 * ID it opens its own connection, takes a named lock built from the normalized tax ID, and looks
 * for an existing supplier before posting, so the lookup and the post both run while that lock is
 * held. The finally block releases the lock and disposes the connection on every exit path.
 */
using System.Net.Http;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Servicios;

/// <summary>
/// Alta y edición de proveedor vía el Bridge del SDK de BriteVex.
/// Flujo: validación RFC → datos obligatorios → duplicado (con candado por RFC) → Bridge.
/// </summary>
public sealed class ProveedoresSdkServicio
{
    private readonly BridgeHttpClientFactory _bridge;
    private readonly ICompanyContext         _empresa;
    private readonly ILogger<ProveedoresSdkServicio> _log;

    public ProveedoresSdkServicio(
        BridgeHttpClientFactory bridge,
        ICompanyContext empresa,
        ILogger<ProveedoresSdkServicio> log)
    {
        _bridge  = bridge;
        _empresa = empresa;
        _log     = log;
    }

    /// <summary>
    /// Builds the common failure shape: the given status, an anonymous body with success false and
    /// the message, and no raw bridge text.
    /// </summary>
    private static RespuestaProveedorSdk Resultado(int estado, string mensaje)
        => new(estado, new { success = false, message = mensaje }, null);

    /// <summary>
    /// GuardarAsync — valida el RFC y los datos obligatorios, revisa duplicados y envía el
    /// proveedor al Bridge. Los errores van en el cuerpo success:false con su mensaje.
    /// </summary>
    public async Task<RespuestaProveedorSdk> GuardarAsync(JsonElement data)
    {
        string cs = _empresa.ConnectionString;
        // beId is 0 when the payload has no usable numeric id, which marks a new supplier; above 0
        // means an edit.
        string? rfc = ReglasProveedorSdk.RfcEnviado(data);
        long beId = ReglasProveedorSdk.BeId(data);

        if (string.IsNullOrWhiteSpace(rfc))
            return Resultado(400, ReglasProveedorSdk.MsgFaltaRfc);

        RfcValidator.ResultadoValidacion validacion = RfcValidator.Validar(rfc);
        if (!validacion.EsValido)
            return new RespuestaProveedorSdk(400, new
            {
                success = false,
                message = ReglasProveedorSdk.MsgRfcInvalido(validacion.Mensaje),
                rfcMensaje = validacion.Mensaje
            }, null);

        // The person type is written into the posted body later, and the generic flag skips both
        // duplicate checks below.
        string tipoPersona = validacion.TipoPersona;
        bool generico = validacion.EsGenerico;

        if (ReglasProveedorSdk.Texto(data, "razonSocial").Length == 0)
            return Resultado(400, ReglasProveedorSdk.MsgFaltaNombre);

        if (!ReglasProveedorSdk.CpValido(ReglasProveedorSdk.Texto(data, "codigoPostal")))
            return Resultado(400, ReglasProveedorSdk.MsgCp);

        // Trimmed upper-case form, so " abc " becomes "ABC" and lookups and the lock name match
        // whatever the spacing or case; the body posted to the bridge keeps the tax ID as sent.
        string rfcNorm = ReglasProveedorSdk.Normalizar(rfc);

        // Edit path: 404 when the record isn't editable, then 409 with the other record's ID when
        // a different supplier already holds the tax ID.
        if (beId > 0)
        {
            if (!await ProveedoresSdkDatos.EsProveedorEditableAsync(cs, beId))
                return Resultado(404, ReglasProveedorSdk.MsgNoEditable);

            if (!generico)
            {
                ProveedorConRfc? otro = await ProveedoresSdkDatos.OtroConRfcAsync(cs, beId, rfcNorm);
                if (otro != null)
                    return new RespuestaProveedorSdk(409, new
                    {
                        success = false,
                        duplicado = true,
                        businessEntityId = otro.Id,
                        message = ReglasProveedorSdk.MsgOtroConRfc(rfcNorm, otro.Nombre, otro.Id)
                    }, null);
            }
        }

        // candado is set only after the lock is acquired, so finally releases only a lock this
        // call holds.
        string? candado = null;
        SqlConnection? cn = null;
        try
        {
            // Here rfc is already known to be non-blank, so this is true only for a new supplier
            // with a non-generic tax ID.
            if (ReglasProveedorSdk.RevisaDuplicadoAlta(beId, rfc, generico))
            {
                cn = new SqlConnection(cs);
                await cn.OpenAsync();

                // A negative result is treated as not acquired and answers 409 asking to retry;
                // the connection opened above is still disposed in finally.
                if (await ProveedoresSdkDatos.TomarCandadoAsync(cn, ReglasProveedorSdk.Candado(rfcNorm)) < 0)
                    return Resultado(409, ReglasProveedorSdk.MsgEnProceso);

                candado = ReglasProveedorSdk.Candado(rfcNorm);

                // Runs on the same connection that holds the lock.
                ProveedorConRfc? previo = await ProveedoresSdkDatos.ExistenteConRfcAsync(cn, rfcNorm);
                if (previo != null)
                    return new RespuestaProveedorSdk(409, new
                    {
                        success = false,
                        duplicado = true,
                        businessEntityId = previo.Id,
                        message = ReglasProveedorSdk.MsgYaExiste(rfcNorm, previo.Nombre, previo.Id)
                    }, null);
            }

            // Replaces any person type the client sent with the one the validator derived.
            string body = ReglasProveedorSdk.ConTipoPersona(data.GetRawText(), tipoPersona);

            HttpResponseMessage resp = await _bridge.Create().PostAsync(
                "/api/CompraMilagros/Proveedores/Crear",
                new StringContent(body, System.Text.Encoding.UTF8, "application/json"));
            string raw = await resp.Content.ReadAsStringAsync();

            (bool ok, string? msg) = ReglasProveedorSdk.LeerBridge(raw);

            // Success needs both an HTTP success status and ok true in the reply body; the raw
            // reply is passed through with 201.
            if (resp.IsSuccessStatusCode && ok)
                return new RespuestaProveedorSdk(201, null, raw);

            _log.LogWarning("Crear proveedor {Status}: {Msg} | body={Body}",
                (int)resp.StatusCode, msg, ReglasProveedorSdk.ParaLog(raw));
            // A bridge message containing the not-editable code maps to 404; any other failure,
            // including an unreadable reply with no message, maps to the generic 400.
            return msg?.Contains(ReglasProveedorSdk.CodigoNoEditable) == true
                ? Resultado(404, ReglasProveedorSdk.MsgNoEditable)
                : Resultado(400, ReglasProveedorSdk.MsgBridge);
        }
        finally
        {
            if (candado != null && cn != null)
            {
                // A failed release is only logged so it doesn't replace the result already being
                // returned.
                try
                {
                    await ProveedoresSdkDatos.SoltarCandadoAsync(cn, candado);
                }
                catch (Exception ex)
                {
                    _log.LogWarning(ex, "No se pudo liberar el candado {Candado}", candado);
                }
            }
            cn?.Dispose();
        }
    }
}
