using System.Collections.Concurrent;
using System.IO.Compression;
using System.Net.Http.Headers;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using Dapper;
using MailKit.Net.Smtp;
using MailKit.Security;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using MimeKit;
using QRCoder;
using Scriban;
using System.Threading.RateLimiting;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Filters;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Controllers;

[Route("api/facturas-sdk")]
[ApiController]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
[RequiresModule("MOD_FACTURAS_SDK", "MOD_SDK_ERP", "MOD_COMERCIAL")]
public partial class FacturasSDKController : ControllerBase
{

    /// <summary>
    /// Allowed invoice-use codes for each tax regime listed here. Regime keys and codes both
    /// compare ignoring case.
    /// </summary>
    private static readonly Dictionary<string, HashSet<string>> _usoCfdiPorRegimen = new(StringComparer.OrdinalIgnoreCase)
    {
        ["616"] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "S01" },
        ["605"] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "CN01", "D01", "D02", "D03", "D04", "D05", "D06", "D07", "D08", "D09", "D10", "S01", "CP01" },
        ["611"] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "CN01", "S01" },
        ["614"] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "CN01", "D04", "S01" },
        ["615"] = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "CN01", "S01" },
    };

    // ─────────────────────────────────────────────────────────────────────────
    // CFDI 4.0 — Uso de CFDI general
    private static readonly HashSet<string> _usoCfdiGenericosOK = new(StringComparer.OrdinalIgnoreCase)
    {
        "G01", "G02", "G03",
        "I01", "I02", "I03", "I04", "I05", "I06", "I07", "I08",
        "D01", "D02", "D03", "D04", "D05", "D06", "D07", "D08", "D09", "D10",
        "S01", "CP01", "CN01",
    };

    /// <summary>
    /// Static, so it is shared by every request for the life of the process. It is concurrent
    /// because requests may use it at once.
    /// </summary>
    private static readonly ConcurrentDictionary<string, string> _catalogoSatCache = new();

    /// <summary>
    /// Catalogue names that are accepted. The match ignores case, so "Moneda" matches "moneda".
    /// </summary>
    private static readonly HashSet<string> _catalogosValidos = new(StringComparer.OrdinalIgnoreCase)
    {
        "forma-pago",
        "metodo-pago",
        "uso-cfdi",
        "regimen-fiscal",
        "moneda",
        "objeto-impuesto",
        "exportacion",
    };

    // ─────────────────────────────────────────────────────────────────────────
    // Helpers robustos para JsonElement (string | number | boolean | null)
    // ─────────────────────────────────────────────────────────────────────────
    
    private static string ReadString(string name, ref bux a) 
    {
        if (!a.request.TryGetProperty(name, out var val))
            return null;

        // A missing property and an explicit JSON null both give null, so callers cannot tell them
        // apart.
        if (val.ValueKind == System.Text.Json.JsonValueKind.Null) return null;
        if (val.ValueKind == System.Text.Json.JsonValueKind.String) return val.GetString();
        
        // Numbers come back as their raw JSON text, so 42 and "42" read the same.
        return val.ToString();
    }

    private static long? ReadLong(string name, ref bux a)
    {
        if (!long.TryParse(ReadString(name, ref a), out var v)) return null;
        return v;
    }

    private static decimal? ReadDecimal(string name, ref bux a)
    {
        // Invariant culture with Any styles, so "1,234.50" parses as 1234.50 whatever the server
        // culture.
        if (!decimal.TryParse(ReadString(name, ref a), System.Globalization.NumberStyles.Any,
               System.Globalization.CultureInfo.InvariantCulture, out var v)) return null;
        return v;
    }

    private static DateTime? ReadDateTime(string name, ref bux a)
    {
        // Unlike ReadDecimal, this parses with the server's current culture.
        if (!DateTime.TryParse(ReadString(name, ref a), out var v)) return null;
        return v;
    }

