/*
 * Piece of TmsFlotillaService: saves a vehicle of the Carta Porte vehicle catalogue
 * (CartaPorteController.VehiculoGuardar, the catalogue vwZ_VehiculoCartaPorte2_0 lists) and, when
 * asked, the same tractor as a TMS unit. Written from its caller; the catalogue's statement is not
 * in the source (CartaPorteSql answers ""), so the save does not run here.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Controllers;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsFlotillaService
{
    public async Task<(bool Ok, string? Error)> GuardarVehiculoAsync(SqlConnection cn, CartaPorteController.CpVehGuardarReq req)
    {
        var error = ValidarVehiculo(req);
        if (error != null) return (false, error);
        var placa = NormalizarPlaca(req.Placa);
        var tipo = (req.Tipo ?? "").Trim().ToUpperInvariant();
        await cn.ExecuteAsync(CartaPorteSql.GuardarVehiculo, new
        {
            req.Id, Tipo = tipo, Nombre = (req.Nombre ?? "").Trim(), Placa = placa, ConfigVehicular = (req.ConfigVehicular ?? "").Trim(),
            req.PermSCT, req.NumPermisoSCT, req.AnioModeloVM, req.PesoBrutoVehicular, req.AseguraRespCivil,
            req.PolizaRespCivil, req.PrimaSeguro, req.AseguraMedAmbiente, req.PolizaMedAmbiente, req.AseguraCarga,
            req.PolizaCarga, req.SubTipoRem,
        });
        if (req.TambienTms && tipo != "REMOLQUE")
        {
            var existente = (await ListarUnidadesAsync(false))
                .FirstOrDefault(u => NormalizarPlaca(u.PlacaVM ?? "") == placa);
            await GuardarUnidadAsync(new TmsUnidad
            {
                Id = existente?.Id ?? 0,
                Nombre = (req.Nombre ?? "").Trim(),
                PlacaVM = placa,
                ConfigVehicular = (req.ConfigVehicular ?? "").Trim(),
                AnioModeloVM = int.TryParse(req.AnioModeloVM, out var anio) ? anio : null,
                PesoBrutoVehicular = req.PesoBrutoVehicular,
                PermSCT = req.PermSCT,
                NumPermisoSCT = req.NumPermisoSCT,
                AseguraRespCivil = req.AseguraRespCivil,
                PolizaRespCivil = req.PolizaRespCivil,
                PrimaSeguro = req.PrimaSeguro,
                Activo = existente?.Activo ?? true,
            });
        }
        return (true, null);
    }

    /// <summary>Mensaje del primer dato que falta o no es válido; null si el vehículo se puede guardar.</summary>
    internal static string? ValidarVehiculo(CartaPorteController.CpVehGuardarReq? req)
    {
        if (req == null) return "Datos del vehículo requeridos.";
        var tipo = (req.Tipo ?? "").Trim().ToUpperInvariant();
        if (tipo != "TRACTOR" && tipo != "REMOLQUE") return "Tipo de vehículo inválido (TRACTOR o REMOLQUE).";
        if (string.IsNullOrWhiteSpace(req.Nombre)) return "El nombre del vehículo es obligatorio.";
        var placa = NormalizarPlaca(req.Placa);
        if (placa.Length < 4 || placa.Length > 10 || !placa.All(char.IsLetterOrDigit)) return "Placa inválida.";
        if (tipo == "TRACTOR" && string.IsNullOrWhiteSpace(req.ConfigVehicular)) return "La configuración vehicular es obligatoria.";
        if (tipo == "REMOLQUE" && string.IsNullOrWhiteSpace(req.SubTipoRem)) return "El subtipo de remolque es obligatorio.";
        if (req.PesoBrutoVehicular < 0) return "El peso bruto vehicular no puede ser negativo.";
        if (!string.IsNullOrWhiteSpace(req.AnioModeloVM) && !int.TryParse(req.AnioModeloVM, out _)) return "Año del modelo inválido.";
        return null;
    }

    // Same normal form as BuscarVehiculoLorlerelPorPlacaAsync: no hyphens or spaces, upper case.
    private static string NormalizarPlaca(string? placa)
        => (placa ?? "").Replace("-", "").Replace(" ", "").Trim().ToUpperInvariant();
}
