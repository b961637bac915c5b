/*
 * Preset factories of the versioned parameters, written from their caller
 * (AsistenciaController.CfgManualAsync): a factory that makes fresh copies of a section's canonical
 * value, for ParametrosControlService.IsValid.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ReglaPresetControl
{
    public static Func<T> PresetFactoryManualEn<T>(T canonico)
    {
        var json = JsonSerializer.Serialize(canonico);
        return () => JsonSerializer.Deserialize<T>(json)!;
    }
}
