/*
 * Turns a product type given as a numeric code or a Spanish or English word into an accepted type
 * code, or null.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

/// <summary>Códigos numéricos de ECPDB.TypeValues.TypeValueID (tipos de producto válidos).</summary>
public static class TiposProducto
{
    public const long Servicio = 4;

    /// <summary>TypeValueID 3 — Paquete.</summary>
    public const long Paquete = 3;

    public static readonly HashSet<long> Validos = new() { 1, 3, Servicio, 6, 18 };

    /// <summary>Acepta id numérico (1,3,4,6,18) o texto del tipo de producto.</summary>
    public static int? Mapear(string? tipo)
    {
        // Null and blank input reach the switch default and give null, and case and outer spaces
        // are ignored.
        var t = (tipo ?? "").Trim().ToLowerInvariant();
        // Numeric text is accepted only if Validos lists it: "18" gives 18, "2" gives null.
        if (int.TryParse(t, out var n))
            return Validos.Contains(n) ? n : null;

        return t switch
        {
            "producto" or "product" => 1,
            "paquete" or "package" => 3,
            "servicio" or "service" => 4,
            "insumo" or "supply" => 6,
            "equipo" or "equipment" => 18,
            _ => null
        };
    }
}
