/*
 * Members of the payroll controller that AsistenciaController.ReglasYPermutas.cs (POST encargados/guardar)
 * calls, written from that caller. Whose company owns a payroll rule, how a rule embedded in a preset
 * is found in NominaConfig.RegionalAutoJson and how it is taken out of the preset show no logic
 * anywhere in the source (another generation's payroll-rule tables): compile-only. With no owning
 * company the action refuses (403).
 */
namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class NominaController
{
    /// <summary>Compile-only: the company that owns a rule of <paramref name="tabla"/> is not in the source.</summary>
    internal static Task<string?> EmpresaDeReglaNominaAsync(HttpContext ctx, string? tabla, int id)
        => Task.FromResult<string?>(null);

    /// <summary>Compile-only: the preset JSON's shape is not in the source.</summary>
    internal static bool PresetReglaParseServidores(string? json, int id, out int configId, out string ruleKey)
    {
        configId = 0; ruleKey = "";
        return false;
    }

    /// <summary>Compile-only: taking a rule out of its preset is not in the source.</summary>
    internal static Task<bool> DesembeberReglaServidoresInstalarAsync(string ruta, int configId, string ruleKey,
        string connStr, bool reemplazar, string encargadosJson)
        => Task.FromResult(false);
}
