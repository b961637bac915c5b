/*
 * Declares the data shapes that a report service passes around, and a syntax-tree visitor that
 * walks a parsed T-SQL fragment and records why the query is rejected. Each visitor override
 * checks one kind of node: object names, function calls, rowset sources or table hints. Every
 * finding goes through one helper, so Violation keeps only the earliest reason. Each override
 * calls its base visit, so the walk goes on to child nodes even after a hit. A second visitor
 * holds an incompatibility flag and a reason.
 */
using System.Text.Json;
using System.Collections.Concurrent;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Win32;
using System.ServiceProcess;
using System.IO.Compression;
using System.Collections.Generic;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Authorization;
using MimeKit;
using MailKit;
using System.Security.Cryptography;
using SysTask = System.Threading.Tasks.Task;
using TaskStatus = System.Threading.Tasks.TaskStatus;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Servicio para EnlaceStudio: ejecución segura de consultas SELECT
/// con validación SQL vía ScriptDom, whitelist de tablas y parámetros.
/// </summary>
public partial class EnlaceStudioReportService
{
    public partial class CatalogoFuente
    {
        public string Fuente { get; set; } = "";
        public string Tipo { get; set; } = "";
        public string Categoria { get; set; }
        public string Descripcion { get; set; }
        public bool Destacado { get; set; }
        public bool Habilitado { get; set; }
        public string Origen { get; set; }
    }

    public partial class EstadoCatalogo
    {
        public int Total { get; set; }
        public int ConDescripcion { get; set; }
        public int Faltantes { get; set; }
        public int Destacados { get; set; }
    }

    /// <summary>
    /// Takes no arguments and always carries the same fixed message, so a catch site gets no detail
    /// about which construct failed.
    /// </summary>
    private sealed class QueryIncompatibleException : Exception
    {
        public QueryIncompatibleException() : base("La consulta usa funciones o estructuras de T-SQL no compatibles con previews governados.") { }
    }

    public class ReporteResumen
    {
        public string AppKey { get; set; } = "";
        public string Nombre { get; set; } = "";
        public string Descripcion { get; set; }
        public byte EngineType { get; set; }
        public int MaxRows { get; set; }
    }

    public class Columna
    {
        public string FieldName { get; set; } = "";
        public string Caption { get; set; }
        public int Orden { get; set; }
    }

    public class Parametro
    {
        public string Nombre { get; set; } = "";
        public byte DataType { get; set; }
        public string? DefaultValue { get; set; }
        public bool Requerido { get; set; }
        public int Orden { get; set; }
    }

    public class GuardarReporteDto
    {
        public string AppKey { get; set; } = "";
        public string Nombre { get; set; } = "";
        public string Descripcion { get; set; }
        public string SourceText { get; set; } = "";
        /// <summary>
        /// Defaults to 30000 ms and 10000 rows when the client omits these values.
        /// </summary>
        public int TimeoutMs { get; set; } = 30000;
        public int? MaxRows { get; set; } = 10000;
        public List<Parametro> Params { get; set; } = new();
        public List<Columna> Columns { get; set; } = new();
    }

    public class ColumnaInfo
    {
        public string Nombre { get; set; } = "";
        public string Tipo { get; set; }
    }

    public class FiltroDto
    {
        public string Columna { get; set; } = "";
        /// <summary>
        /// Defaults to "=" when the client sends no operator.
        /// </summary>
        public string Operador { get; set; } = "=";
        public string Valor { get; set; }
    }

    public class ConstruirReporteDto
    {
        public string Fuente { get; set; } = "";
        public List<string> Columnas { get; set; } = new();
        public List<FiltroDto> Filtros { get; set; } = new();
    }

    private class DefinicionReporte
    {
        public int ReportId { get; set; }
        public string Nombre { get; set; } = "";
        public byte EngineType { get; set; }
        public string SourceText { get; set; } = "";
        public int TimeoutMs { get; set; }
        public int MaxRows { get; set; }
        public List<Parametro> Params { get; set; } = new();
        public List<Columna> Columns { get; set; } = new();
    }

    public partial class ResultadoReporte
    {
        public string Nombre { get; set; } = "";
        public bool Validado { get; set; }
        public bool BloqueadoPorGobernanza { get; set; }
        public string Mensaje { get; set; }
        public List<Columna> Columns { get; set; } = new();
        public List<Dictionary<string, object?>> Rows { get; set; } = new();
        public int RowCount { get; set; }
        public bool Truncated { get; set; }
        public int DurationMs { get; set; }

        /// <summary>
        /// Both factories leave Validado false and Rows and Columns empty; only Bloqueado also sets
        /// BloqueadoPorGobernanza, so callers can tell a governance block from an ordinary error.
        /// </summary>
        public static ResultadoReporte Error(string m) => new() { Mensaje = m };
        public static ResultadoReporte Bloqueado(string m) => new() { BloqueadoPorGobernanza = true, Mensaje = m };
    }


    private sealed class CustomVisitor : TSqlFragmentVisitor
    {
        /// <summary>
        /// Stays null while the walk finds nothing, so null after a full walk means no rule was
        /// broken.
        /// </summary>
        public string? Violation;

        /// <summary>
        /// First-wins: once a reason is stored, later calls are ignored, so the reported message
        /// belongs to the first offending node in traversal order.
        /// </summary>
        private void ReportarViolacion(string reason)
        {
            if (Violation == null)
                Violation = reason;
        }

        /// <summary>
        /// Checks every schema-qualified or bare object name the parser produces, such as table,
        /// view or function names.
        /// </summary>
        public override void Visit(SchemaObjectName node)
        {
            var schema = node.SchemaIdentifier?.Value;
            var baseName = node.BaseIdentifier?.Value ?? "";

            // The else-if chain gives one name at most one reason, and the schema check runs
            // first. Because Violation is first-wins, a later branch can only be reported for a
            // name when no earlier node has already broken a rule.
            if (IsBlockedSchema(schema))
            {
                ReportarViolacion($"Acceso prohibido al esquema bloqueado '{schema}' o tabla '{baseName}'.");
            }
            else if (baseName.StartsWith("Operacion_", StringComparison.OrdinalIgnoreCase))
            {
                ReportarViolacion($"Operacion_: '{baseName}'.");
            }
            else if (baseName.StartsWith("pos_", StringComparison.OrdinalIgnoreCase) && schema == null)
            {
                ReportarViolacion($"No se permite hacer referencia a '{baseName}' ni al prefijo de scripts locales '{baseName}' en la base de datos compartida SQL Server.");
            }
            else if (FuncionesSistemaProhibidas.Contains(baseName))
            {
                ReportarViolacion($"Funcion sistema Prohibida '{baseName}'.");
            }

            base.Visit(node);
        }

        public override void Visit(FunctionCall node)
        {
            var name = node.FunctionName?.Value ?? "";
            // && binds tighter than ||, so the no-call-target condition limits only the pos_ test.
            // Operacion_ names and PantallaYaVinculada are reported whether or not they are
            // qualified.
            if (name.StartsWith("Operacion_", StringComparison.OrdinalIgnoreCase) ||
                name.StartsWith("pos_", StringComparison.OrdinalIgnoreCase) && node.CallTarget == null ||
                name.Equals("PantallaYaVinculada", StringComparison.OrdinalIgnoreCase))
            {
                ReportarViolacion($"Ejecución de función de sistema prohibida '{name}'.");
            }

            // When a call is written with a prefix, any part of that prefix that is dbo or a
            // blocked schema is reported, e.g. dbo.Calcular(x) fails here even though its name
            // passes the test above.
            if (node.CallTarget is MultiPartIdentifierCallTarget target && target.MultiPartIdentifier?.Identifiers != null)
            {
                if (target.MultiPartIdentifier.Identifiers.Any(i => IsBlockedSchema(i.Value) || string.Equals(i.Value, "dbo", StringComparison.OrdinalIgnoreCase)))
                {
                    ReportarViolacion($"Ejecución de función protegida '{name}' involucrando esquemas no permitidos.");
                }
            }
            base.Visit(node);
        }

        /// <summary>
        /// These rowset-source overrides report unconditionally: the mere presence of the node
        /// rejects the query, whatever its arguments.
        /// </summary>
        public override void Visit(AdHocTableReference node)
        {
            ReportarViolacion("Se detectó OpenRowset/OpenQuery que está prohibido.");
            base.Visit(node);
        }

        public override void Visit(OpenRowsetTableReference node)
        {
            ReportarViolacion("Se detectó OpenRowset que está prohibido.");
            base.Visit(node);
        }

        public override void Visit(OpenQueryTableReference node)
        {
            ReportarViolacion("Se detectó OpenQuery que está prohibido.");
            base.Visit(node);
        }

        public override void Visit(BulkOpenRowset node)
        {
            ReportarViolacion("Se detectó BULK INSERT/OPENROWSET.");
            base.Visit(node);
        }

        /// <summary>
        /// Only hint kinds listed in HintsProhibidos are rejected; any other hint passes.
        /// </summary>
        public override void Visit(TableHint node)
        {
            if (HintsProhibidos.Contains(node.HintKind))
            {
                // The message shows the enum member name in upper case, so a hint kind named
                // NoLock would appear as NOLOCK.
                ReportarViolacion($"Uso prohibido del WITH ({node.HintKind.ToString().ToUpperInvariant()})");
            }
            base.Visit(node);
        }
    }

    private sealed partial class CompatibilidadVisitor : TSqlFragmentVisitor
    {
        /// <summary>
        /// Starts as false with Motivo null; nothing in the shown members sets them.
        /// </summary>
        public bool Incompatible;
        public string? Motivo;
    }
}
