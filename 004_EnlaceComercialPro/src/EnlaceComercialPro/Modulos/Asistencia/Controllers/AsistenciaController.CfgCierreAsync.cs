/*
 * The closing settings as AsistenciaController.GuardarConfig.cs stores them (ECP_AsistConfig, its keys); a
 * key with no row, or no table, keeps CfgCierre's default.
 */
using System.Data;
using System.Globalization;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    private static async Task<CfgCierre> CfgCierreAsync(IDbConnection db)
    {
        var cfg = new CfgCierre();
        if (!await AsistConfigDatos.ExisteAsync(db)) return cfg;
        // Only these eleven keys are read, so settings such as DespConcepto or the tolerances
        // always keep their CfgCierre defaults here.
        var c = await AsistConfigDatos.LeerAsync(db, "PUNT_MONTO", "PUNT_CONCEPTO", "PUNT_TOL", "PUNT_PCT", "ASIS_MONTO", "ASIS_CLAVE",
            "ASIS_PCT", "DESP_MONTO", "DESP_PCT", "PRIMA_DOM_ACTIVO", "PRIMA_DOM_PCT");
        // Dec parses with invariant culture, so "1.5" gives 1.5, while Int uses the current
        // culture; text that fails to parse gives null, and the ?? below keeps the current
        // default.
        decimal? Dec(string k) => c.TryGetValue(k, out var v) && decimal.TryParse(v, NumberStyles.Any, CultureInfo.InvariantCulture, out var x) ? x : null;
        int? Int(string k) => c.TryGetValue(k, out var v) && int.TryParse(v, out var x) ? x : null;
        cfg.PuntMonto = Dec("PUNT_MONTO") ?? cfg.PuntMonto;
        cfg.PuntConcepto = Int("PUNT_CONCEPTO") ?? cfg.PuntConcepto;
        cfg.PuntTolerancia = Int("PUNT_TOL") ?? cfg.PuntTolerancia;
        // Percentages are taken as stored, with no range check, so a stored 500 stays 500.
        cfg.PuntPct = Dec("PUNT_PCT") ?? cfg.PuntPct;
        cfg.AsisMonto = Dec("ASIS_MONTO") ?? cfg.AsisMonto;
        cfg.AsisConcepto = Int("ASIS_CLAVE") ?? cfg.AsisConcepto;
        cfg.AsisPct = Dec("ASIS_PCT") ?? cfg.AsisPct;
        cfg.DespMonto = Dec("DESP_MONTO") ?? cfg.DespMonto;
        cfg.DespPct = Dec("DESP_PCT") ?? cfg.DespPct;
        // Only the exact text "SI" turns this on; "si", "S" or "1" turn it off, and a missing key
        // keeps the default.
        cfg.PrimaDomActivo = c.TryGetValue("PRIMA_DOM_ACTIVO", out var pd) ? pd == "SI" : cfg.PrimaDomActivo;
        cfg.PrimaDomPct = Dec("PRIMA_DOM_PCT") ?? cfg.PrimaDomPct;
        return cfg;
    }
}
