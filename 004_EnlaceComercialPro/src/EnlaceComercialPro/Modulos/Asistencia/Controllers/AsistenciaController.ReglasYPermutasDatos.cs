/*
 * Members of the attendance controller that AsistenciaController.ReglasYPermutas.cs calls and that stand in none of the built parts,
 * written from their callers: the tenant's connection (_clientes/_tenant, the request company's
 * connection, the same one Db() opens), the clock (_tiempo), the payroll-period list
 * (_periodosNomina over NominaLecturaDatos), the swap service (PermutaServicio over PermutasDatos),
 * the employee lookup for a swap, the state parser, the answer helpers (Mal, Rd, Bloque, FechaMx)
 * and the members of the ReglasYPermutas piece's DTOs and of the closed week that the built shapes lack. The pre-payroll
 * measurement of a closed period (CalcularMedicionSnapshotAsync) and the technical-destination rule
 * (EsTecnicaDestino) show no logic anywhere in the source: compile-only.
 */
using System.Data;
using System.Text.Json.Serialization;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>
    /// Conexión de una empresa: la de la petición (la misma que abre <c>Db()</c>) o la de otra
    /// empresa por su clave.
    /// </summary>
    private sealed class ClientesConexion(IPersonalContext personal, ICompanyContext empresa)
    {
        public Task<string> GetConnectionStringAsync(string? ruta) => Task.FromResult(
            string.IsNullOrEmpty(ruta) || ruta == empresa.EmpresaActual ? personal.ConnectionString : empresa.GetConnectionStringFor(ruta));
    }

    private sealed class TenantActual(ICompanyContext empresa)
    {
        public string ClientSlug => empresa.EmpresaActual;
    }

    private sealed class Reloj
    {
        public DateTimeOffset Ahora => DateTimeOffset.UtcNow;
        public DateTime HoyLocal => DateTime.Now.Date;
    }

    private ClientesConexion _clientes => new(_personal, _empresa);
    private TenantActual _tenant => new(_empresa);
    private Reloj _tiempo { get; } = new();
    private PeriodosNominaLector _periodosNomina => new(async () => (await NominaAsync()) is { Resolved: true } n ? n.ConnectionString : null);
    private PermutaServicio PermutaServicio => new(Db);

    private IActionResult Mal(string mensaje) => BadRequest(new { ok = false, mensaje });

    private IActionResult Rd(int status, object body) => StatusCode(status, body);

    /// <summary>El periodo de nómina que cubre la fecha ya está cerrado.</summary>
    private IActionResult Bloque(string periodo) => Conflict(new { ok = false, bloqueado = true, periodo });

    private static string FechaMx(DateTime f) => f.ToString("dd/MM/yyyy");

    /// <summary>Estado guardado de una permuta (PENDIENTE, AUTORIZADA, RECHAZADA, CANCELADA).</summary>
    private static string ParseEstado(string? estado) => (estado ?? "").Trim().ToUpperInvariant();

    private async Task<EmpPerm?> BuscarEmpleado(int id)
    {
        await using var db = Db();
        await db.OpenAsync();
        return (await ObtenerEmpPermAsync(db, new[] { id })).FirstOrDefault();
    }

    /// <summary>Compile-only: the technical-destination rule of the payroll settings is not in the source.</summary>
    private static bool EsTecnicaDestino(string? ra) => false;

    /// <summary>
    /// Compile-only: the measurement of a closed period's snapshot (another generation's engine) is
    /// in no source; the action's own catch answers its 500.
    /// </summary>
    private static Task<MedicionSnapshot> CalcularMedicionSnapshotAsync(SqlConnection db, int id, Semana sem,
        object? filas, AsistenciaCalculo.ReglasCalculo reglas, object? contexto, Reloj tiempo,
        ClientesConexion clientes, TenantActual tenant)
        => throw new NotSupportedException("La medición del cierre no está en el código.");

    private sealed class MedicionSnapshot
    {
        public System.Dynamic.ExpandoObject ToExpandoObject() => new();
    }

    public sealed partial class EncargadosDto
    {
        public string? Tabla { get; set; }
        public int Id { get; set; }
        public List<int>? Ids { get; set; }
        public string? ReemplazarTodo { get; set; }
    }

    public sealed partial class CfgManual
    {
        public bool Activa { get; set; }
        public string? Explicacion { get; set; }
    }

    public sealed partial class CfgManualDto
    {
        public bool Activa { get; set; }
        public string? Explicacion { get; set; }
        public System.Text.Json.JsonElement? Preguntas { get; set; }
    }

    public sealed partial class PermutaDto
    {
        public int IdA { get; set; }
        public int IdB { get; set; }
        public DateTime? DiaExtra { get; set; }
        public DateTime? DiaDado { get; set; }
        public string? Notas { get; set; }
    }

    public sealed partial class Semana
    {
        [JsonIgnore] public DateTime Inicio => DateTime.TryParse(Lunes, out var d) ? d : default;
        [JsonIgnore] public DateTime Fin => DateTime.TryParse(Domingo, out var d) ? d : default;
        /// <summary>Clave del centro del cierre; la semana guardada no la lleva.</summary>
        [JsonIgnore] public string? Centro { get; set; }
    }
}
