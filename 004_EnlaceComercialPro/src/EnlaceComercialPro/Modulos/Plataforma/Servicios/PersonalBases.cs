/*
 * Maps payroll company databases to connection strings and to the accounting company that shares
 * their tax ID, and reads the issuing company's fiscal data. Nearly every public method first
 * passes its database through Existe, so a blank, uncataloged or inactive database yields null
 * rather than an error. Tax IDs are compared only after Normaliza strips them to upper-case
 * letters and digits. The bridge registry is resolved at call time from the service provider, so
 * it can be absent. RequierePersonalAttribute applies the same per-company check to each request
 * before the action runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public sealed class PersonalBases
{
    private readonly INominaEmpresaCatalog _catalogo;
    private readonly NominaConnection _conexion;
    private readonly ILogger<PersonalBases> _log;
    /// <summary>
    /// Resolves BridgePoolRegistry per call with GetService, which yields null when it is not
    /// registered; both accounting lookups then return null.
    /// </summary>
    private readonly IServiceProvider _servicios;

    public PersonalBases(INominaEmpresaCatalog cat, NominaConnection conn, ILogger<PersonalBases> log, IServiceProvider sp)
    {
        _catalogo = cat;
        _conexion = conn;
        _log = log;
        _servicios = sp;
    }

    /// <summary>
    /// Keeps only letters and digits, then upper-cases them, so "abc-123 x" becomes "ABC123X" and a
    /// null tax ID becomes "".
    /// </summary>
    private static string Normaliza(string s)
    {
        return new string((s ?? "").Where(char.IsLetterOrDigit).ToArray()).ToUpperInvariant();
    }

    public string ComercialMismoRfc(string nominaDb)
    {
        if (!Existe(nominaDb))
        {
            return null;
        }

        // The catalog entry is matched by database name ignoring case; a missing entry or tax ID
        // normalizes to "" and fails the length check below.
        var rfc = Normaliza(_catalogo.Cached.FirstOrDefault((NominaEmpresa e) => string.Equals(e.Db, nominaDb, StringComparison.OrdinalIgnoreCase))?.Rfc);
        if (rfc.Length < (int)nsh.dltr(29))
        {
            return null;
        }

        // Takes the first registry endpoint whose normalized tax ID equals this one and that has a
        // database name; endpoint order decides among duplicates.
        var empresaId = _servicios.GetService<EnlaceComercialPro.Services.BridgePoolRegistry>()?.GetAll().FirstOrDefault((EnlaceComercialPro.Services.BridgePoolRegistry.BridgeEndpoint ep) => Normaliza(ep.Rfc) == rfc && !string.IsNullOrWhiteSpace(ep.DbName))?.DbName;

        string current = empresaId;
        // Only database names beginning with "ec_" are returned, and that prefix is compared
        // case-sensitively.
        if (current == null || !current.StartsWith("ec_"))
        {
            return null;
        }

        return current;
    }

    public string ComercialParaWhatsApp(string nominaDb)
    {
        if (!Existe(nominaDb))
        {
            return null;
        }

        EnlaceComercialPro.Services.BridgePoolRegistry br = _servicios.GetService<EnlaceComercialPro.Services.BridgePoolRegistry>();
        if (br == null)
        {
            return null;
        }

        var rfc = Normaliza(_catalogo.Cached.FirstOrDefault((NominaEmpresa e) => string.Equals(e.Db, nominaDb, StringComparison.OrdinalIgnoreCase))?.Rfc);
        // A tax ID that is too short or has no matching endpoint leaves extra null, so the
        // registry default is used instead.
        EnlaceComercialPro.Services.BridgePoolRegistry.BridgeEndpoint extra = ((rfc.Length >= (int)nsh.dltr(29)) ? br.GetAll().FirstOrDefault((EnlaceComercialPro.Services.BridgePoolRegistry.BridgeEndpoint ep) => Normaliza(ep.Rfc) == rfc) : null);
        try
        {
            // Only GetDefault sits inside the try; an exception from GetAll above still propagates
            // to the caller.
            return (extra ?? br.GetDefault())?.EmpresaId;
        }
        catch
        {
            return null;
        }
    }

    public async Task<EmisorFiscal> EmisorAsync(string nominaDb)
    {
        if (!Existe(nominaDb))
        {
            return null;
        }

        try
        {
            using SqlConnection gcn = new SqlConnection(_conexion.GeneralesConnectionString);
            var r = await gcn.QueryFirstOrDefaultAsync<(string Nombre, string Empresa, string Rfc, string RegimenFiscal, string Calle, string Numero, string Localidad, string Telefono, string Representante1, string Representante2, string Representante3)>("SELECT Nombre, Empresa, Rfc, RegimenFiscal, Calle, CONCAT_WS(' ', NumeroExterior, NumeroInterior) AS Numero,\n                       CONCAT_WS(', ', Municipio, Estado, Cp, Pais) AS Localidad, Telefono,\n                       NULL AS Representante1, NULL AS Representante2, NULL AS Representante3\n                FROM dbo.Configuracion WHERE Predeterminada=1", new
            {
                db = nominaDb
            });
            // Null in both name columns means no row matched, so there is no issuer.
            if (r.Nombre == null && r.Empresa == null)
            {
                return null;
            }

            // Blank parts are dropped, so "Av. Juárez", "#12" and a null locality give "Av.
            // Juárez\n#12".
            var domicilio = Lineas(r.Calle, string.IsNullOrWhiteSpace(r.Numero) ? null : "#" + r.Numero.Trim(), r.Localidad);
            return new EmisorFiscal
            {
                Nombre = (string.IsNullOrWhiteSpace(r.Empresa) ? r.Nombre : r.Empresa)?.Trim() ?? "",
                Rfc = (r.Rfc ?? "").Trim(),
                RegimenFiscal = (r.RegimenFiscal ?? "").Trim(),
                Domicilio = domicilio,
                Telefono = (r.Telefono ?? "").Trim(),
                Representante = Lineas(r.Representante1, r.Representante2, r.Representante3),
            };
        }
        catch (Exception x)
        {
            _log.LogError(x, "No se pudo leer el emisor fiscal de {Db}", nominaDb);
            return null;
        }
    }

    public string ConexionComercialPara(string connString)
    {
        try
        {
            var nominaDb = Despacho.RecortarTexto(new SqlConnectionStringBuilder(connString).InitialCatalog, (int)nsh.dltr(5439));
            if (Existe(nominaDb))
            {
                using SqlConnection cn = new SqlConnection(connString);
                cn.Open();
                // A parameter value of 1 in the payroll database turns off the accounting
                // connection for it; a missing row reads as null and does not.
                var i = cn.ExecuteScalar<int?>("SELECT Valor FROM dbo.Parametros WHERE Parametro='EncimarConexionAComercial'", null, null, null, null);
                if (i.GetValueOrDefault() == 1)
                {
                    return null;
                }
            }

            // When the database fails Existe, the parameter is skipped, but ComercialMismoRfc
            // returns null anyway.
            var comercial = ComercialMismoRfc(nominaDb);
            if (comercial == null)
            {
                return null;
            }

            // Any failure while parsing, opening or querying is swallowed by the catch below and
            // yields null.
            return _conexion.Britevex(comercial, false);
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// If Despacho.CentroEmpresasInstancia(0) returns null, the inactivity check is treated as passed, because null is not
    /// equal to true.
    /// </summary>
    public bool Existe(string db) => !string.IsNullOrWhiteSpace(db) && _catalogo.IsValid(db) && Despacho.CentroEmpresasInstancia(0)?.EsInactiva("Nomina", db) != true;

    public string ConnectionStringFor(string db, bool paraChecadas = false)
    {
        if (!Existe(db))
        {
            return null;
        }

        // On this path the database is never validated with Despacho.AplicarEsquemaPersonal; a null server aborts the
        // call with NominaEnMantenimientoException instead of returning null.
        if (paraChecadas && Despacho.ReglaTexto(db, (int)nsh.dltr(365)))
        {
            string server = Despacho.RecortarTexto(db, (int)nsh.dltr(5627));
            if (server == null)
            {
                throw new NominaEnMantenimientoException(db);
            }

            return _conexion.Servidor(server);
        }

        string cs = _conexion.For(db);
        // With paraChecadas set, null is returned only when both checks fail.
        if (paraChecadas && !Despacho.ReglaTexto(db, (int)nsh.dltr(1360)) && !Despacho.ReglaTexto(cs, (int)nsh.dltr(368)))
        {
            return null;
        }

        // Unlike ConPersonal, an exception from this validation is not caught and reaches the
        // caller.
        Despacho.AplicarEsquemaPersonal(db, cs, _log, 2);
        return cs;
    }

    public List<(string Db, string Cs)> ConPersonal()
    {
        List<(string Db, string Cs)> res = new List<(string Db, string Cs)>();
        IReadOnlyList<NominaEmpresa>? emps;
        try
        {
            // Blocks on the async catalog call; if it fails, an empty list is returned instead of
            // an error.
            emps = _catalogo.ListAsync(false).GetAwaiter().GetResult();
        }
        catch (Exception x)
        {
            _log.LogError(x, "No se pudo leer el catálogo maestro de empresas", Array.Empty<object>());
            return res;
        }

        foreach (NominaEmpresa e in emps)
        {
            // Inactive databases are skipped, as are those matching the condition under which
            // ConnectionStringFor switches to another server.
            if (Despacho.CentroEmpresasInstancia(0)?.EsInactiva("Nomina", e.Db) == true || Despacho.ReglaTexto(e.Db, (int)nsh.dltr(365)))
            {
                continue;
            }

            var cs = _conexion.For(e.Db);
            if (!Despacho.ReglaTexto(cs, (int)nsh.dltr(368)))
            {
                continue;
            }

            try
            {
                // A database is added only if validation succeeds; failures are logged and
                // skipped, so catalog order is kept for the rest.
                Despacho.AplicarEsquemaPersonal(e.Db, cs, _log, 2);
                res.Add((e.Db, cs));
            }
            catch (Exception x)
            {
                _log.LogWarning(x, "Empresa {Db} inválida al calcular el personal; se omite", e.Db);
            }
        }

        return res;
    }

    /// <summary>
    /// Joins the trimmed non-blank parts with "\n"; when every part is blank, the result is "".
    /// </summary>
    internal static string Lineas(params string[] p) => string.Join("\n", from x in p where !string.IsNullOrWhiteSpace(x) select x.Trim());
}

/// <summary>
/// May be applied to a controller or to a single action.
/// </summary>
[AttributeUsage(AttributeTargets.Class | AttributeTargets.Method)]
public sealed class RequierePersonalAttribute : Attribute, IAsyncActionFilter
{
    public async Task OnActionExecutionAsync(ActionExecutingContext ctx, ActionExecutionDelegate next)
    {
        IPersonalContext pc = ctx.HttpContext.RequestServices.GetRequiredService<IPersonalContext>();
        if (!pc.Resuelta)
        {
            // Setting Result without calling next short-circuits the action.
            ctx.Result = Sin();
            return;
        }

        try
        {
            Despacho.AplicarEsquemaPersonal(pc.Empresa, pc.ConnectionString, null, 2);
        }
        catch (Exception x) when (!(x is PersonalSinEmpresaException))
        {
            ctx.HttpContext.RequestServices.GetRequiredService<ILogger<RequierePersonalAttribute>>().LogWarning(x, "Empresa de personal {Empresa} no válida", pc.Empresa);
            ctx.Result = new ObjectResult(new
            {
                mensaje = "La empresa de personal no está disponible."
            })
            {
                StatusCode = (int)nsh.dltr(5365),
            };
            return;
        }

        var ctx2 = await next();
        // Exception is set only if no inner filter has already handled the exception; other
        // exceptions keep propagating.
        if (ctx2.Exception is PersonalSinEmpresaException)
        {
            ctx2.Result = Sin();
            // Marking the exception handled makes MVC return the Sin result instead of rethrowing.
            ctx2.ExceptionHandled = true;
        }
    }

    private static IActionResult Sin() => new ObjectResult(new
    {
        mensaje = "Selecciona una empresa de personal.",
        sinEmpresaNomina = true
    })
    {
        StatusCode = (int)nsh.dltr(5486)
    };
}
