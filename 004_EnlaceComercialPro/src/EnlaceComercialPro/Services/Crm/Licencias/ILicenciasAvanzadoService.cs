/*
 * Advanced license operations: movement history, renewal and client transfer (each returning an
 * int), status changes with an optional reason, the product catalogue, certificate upload from a
 * stream that returns a string, and projected revenue.
 */
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services.Crm.Licencias;

public interface ILicenciasAvanzadoService
{
    // Movimientos
    Task<IEnumerable<LicenciaMovimientoDto>> ListarMovimientosAsync(int idLicencia);

    // Operaciones
    Task<int> RenovarAsync(int idLicencia, RenovarLicenciaReq req, string? usuario);
    Task<int> TransferirClienteAsync(int idLicencia, TransferirLicenciaReq req, string? usuario);
    /// <summary>
    /// Status change returns nothing, unlike renewal and transfer.
    /// </summary>
    Task CambiarEstatusAsync(int idLicencia, string nuevoEstatus, string? motivo, string? usuario);

    // Catálogo
    Task<IEnumerable<LicenciaProductoCatalogoDto>> ListarCatalogoAsync(bool soloActivos);

    // Certificados
    Task<string> SubirCertificadoAsync(int idLicencia, Stream contenido, string nombreArchivo, string? usuario);

    // Ingresos proyectados
    Task<IngresosLicenciasDto> IngresosProyectadosAsync();
}
