/*
 * Copies an order through a shared routine. After an invoice is stamped, it reads the order,
 * collects the ids of linked documents, registers the invoice on them and then adds an event to
 * each one. Each call opens one connection and disposes it on return. Once the ids pass the first
 * check, every failure is logged and never thrown.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios.Documentos;
using EnlaceComercialPro.Modulos.Crm.Servicios.Documentos.Models;
using EnlaceComercialPro.Modulos.SAT.Servicios;
using Microsoft.Data.SqlClient;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

public partial class CotizacionPedidoService : ICotizacionPedidoService
{
    public async Task<int> CopiarPedidoAsync(int idPedido, string empresaPedido)
    {
        // The connection is disposed only after the awaited copy finishes, so the copy holds it
        // the whole time.
        using var conn = _dapperRepo.OpenConnection();
        return await CopiarPedido_08_09_33_Async(conn, idPedido, empresaPedido, 16);
    }

    public async Task PostTimbradoCrmAsync(int idPedido, long documentId, string folioFactura)
    {
        // Non-positive ids end the call quietly, before any connection is opened.
        if (idPedido <= 0 || documentId <= 0) return;

        try
        {
            using var conn = _dapperRepo.OpenConnection();

            var config = await Dapper.SqlMapper.QueryFirstOrDefaultAsync<dynamic>(
                conn,
                "SELECT ID_TIPO, ID_USUARIO_PROPIETARIO, EMPRESA FROM CRM_PEDIDO WHERE ID = @p",
                new { p = idPedido });

            if (config == null) return;

            int idTipoDoc   = Convert.ToInt32(config.ID_TIPO);
            // A null owner becomes "SISTEMA:" plus the type value; for example, type 3 gives
            // "SISTEMA:3".
            string usuario  = (string)config.ID_USUARIO_PROPIETARIO ?? "SISTEMA:" + idTipoDoc;
            string empresa  = _empresaProvider.EmpresaActual;

            // The query uses DISTINCT, so a document with several matching rows is listed,
            // registered and extended only once.
            var lineas = (await Dapper.SqlMapper.QueryAsync<int>(conn,
                @"SELECT DISTINCT d.ID_PEDIDO FROM CRM_PEDIDO_DETALLE d
                  JOIN CRM_PEDIDO p ON d.ID_PEDIDO = p.ID
                  WHERE d.ID_PEDIDO_ORIGEN = @idCot AND p.VALIDO = 1",
                new { idCot = idPedido })).ToList();

            if (lineas.Count == 0) return;

            // The registrar is optional: without it nothing is linked and only a warning is
            // logged.
            if (_registradorDocumento == null)
            {
                _logger.LogWarning("[CRM-TRACE] PostTimbradoCrm: IRegistradorDocumento no inyectado, se omite timbrado automático. IdPedido: {Id}", idPedido);
                return;
            }

            await _registradorDocumento.RegistrarFacturaAsync(lineas, idTipoDoc, usuario, (int)documentId, folioFactura, empresa);

            string textoEvento = empresa + " - Facturado exitosamente. ID Central: " + documentId;
            foreach (var distLink in lineas)
            {
                // A try around each document lets the others run when one extension fails.
                try
                {
                    bool extendido = await _registradorDocumento.ExtenderPorFacturaAsync(distLink, 0, textoEvento, "TIMBRADO:" + usuario);
                    _logger.LogInformation("[CRM-TRACE] Documento ID {Id} extendido tras timbrado: {Resultado}. {Texto}", distLink, extendido ? "OK" : "SIN CAMBIOS", textoEvento);
                }
                catch (Exception exStep) { _logger.LogError(exStep, "[CRM-TRACE] Fallo al extender documento ID {Id} tras timbrado. {Texto}", distLink, textoEvento); }
            }
        }
        catch (Exception ex)
        {
            // The error is logged and swallowed, so the stamping caller never fails because of
            // this step.
            _logger.LogError(ex, "[CRM-TRACE] Error en post-procesamiento de timbrado CRM. IdPedido: {Id}, DocId: {Doc}", idPedido, documentId);
        }
    }
}
