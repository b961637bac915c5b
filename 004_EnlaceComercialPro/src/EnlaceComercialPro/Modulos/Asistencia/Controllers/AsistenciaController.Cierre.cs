/*
 * Members of the attendance controller that its closing parts (PeriodosNomina, HojaFirmaCierre) call and that stand in
 * none of them, written from their callers: the closing read for signing (the row of
 * CierresDatos.EnvioAsync), the payroll period row of the period list, the sent id of a closing and
 * the payroll's state of that period, close of an open closing, the responsible users of each
 * centre and their names.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>
    /// Cierre de asistencia para firmar, con las columnas de CierresDatos.EnvioAsync. Esa lectura solo
    /// trae cierres aprobados y vigentes, así que un cierre leído está cerrado.
    /// </summary>
    public sealed class CierreFirma
    {
        public int Id { get; set; }
        public DateTime FechaInicio { get; set; }
        public DateTime FechaFin { get; set; }
        public DateTime Fi { set => FechaInicio = value; }
        public DateTime Ff { set => FechaFin = value; }
        public int? CentroId { get; set; }
        public string? Nomina { get; set; }
        public int? PeriodoNumero { get; set; }
        public int? PeriodoNom { set => PeriodoNumero = value; }
        public int? Ejer { get; set; }
        public string? Resumen { get; set; }
        public string? Usuario { get; set; }
        public string Estado { get; set; } = "Cerrado";
        /// <summary>Periodo de nómina al que se envió; la tabla de cierres no lo guarda.</summary>
        public int? EnviadoIdPeriodo { get; set; }
    }

    /// <summary>Periodo de nómina de NominaLecturaDatos.PeriodosParaListaAsync.</summary>
    private sealed class CatNominaPeriodoLite
    {
        public int IDPeriodo { get; set; }
        public int Numero => IDPeriodo;
        public int Ejercicio { get; set; }
        public DateTime FechaInicio { get; set; }
        public DateTime FechaFin { get; set; }
        public DateTime Ini => FechaInicio;
        public DateTime Fin => FechaFin;
        /// <summary>Estatus de cálculo del periodo en la nómina (nulo si no tiene fila de estatus).</summary>
        public object? Estatus { get; set; }
        public object? Calculado => Estatus;
        public bool? Afectado { get; set; }
    }

    /// <summary>Periodo de nómina al que se envió el cierre, si la fila lo trae.</summary>
    private static int? CierreEnviadoId(object? cierre)
        => cierre is IDictionary<string, object> fila && fila.TryGetValue("EnviadoIdPeriodo", out var v) && v is int id ? id : null;

    /// <summary>Estado en la nómina del periodo al que se envió un cierre.</summary>
    private static async Task<object?> RevisarEnvioCpqAsync(SqlConnection db, string nominaCs, int idPeriodo)
    {
        await using var ndb = new SqlConnection(nominaCs);
        await ndb.OpenAsync();
        return new { idPeriodo, afectado = await NominaLecturaDatos.PeriodoAfectadoAsync(ndb, idPeriodo) };
    }

    private static Task<bool> ExisteTablaAsync(IDbConnection db, string tabla, IDbTransaction? tx)
        => EsquemaDatos.ExisteTablaAsync(db, tabla, tx);

    /// <summary>Cierra un cierre abierto y vigente; 0 si no hay uno así.</summary>
    private Task<int> CerrarAsync(IDbConnection db, int id)
        => db.ExecuteAsync(
            @"UPDATE AsistenciaCierre SET Estatus = N'Aprobado', UltimoUsuario = @u, FechaCapturaCierre = GETDATE()
               WHERE Id = @id AND Estatus = N'Abierto' AND Eliminado = 0",
            new { id, u = Usuario });

    private static Task<int> ReabrirAsync(IDbConnection db, int id, string usuario, string motivo)
        => CierresDatos.ReabrirAsync(db, id, usuario, motivo);

    /// <summary>Pares (nombre del centro, usuario encargado) de los encargados activos.</summary>
    private static async Task<List<(string, string)>> ResponsablesPorCentroAsync(IDbConnection db)
        => (await db.QueryAsync<(string, string)>(
            @"SELECT c.Nombre, e.Usuario FROM dbo.EncargadoCentro e
               JOIN ECP_CentroTrabajo c ON c.Id = e.CentroId
              WHERE e.Activo = 1")).ToList();

    /// <summary>Nombre (primer y segundo nombre) de cada usuario de la lista.</summary>
    private static async Task<List<(string, string)>> NombresUsuariosAsync(IDbConnection db, List<string> usuarios)
        => (await db.QueryAsync<(string, string)>(
            @"SELECT CveUsr, IIF(COALESCE(SegundoNombre,'') = '', PrimerNombre, PrimerNombre + ' ' + SegundoNombre)
                FROM PAC1.dbo.ADMUSUARIOS WHERE CveUsr IN @usuarios",
            new { usuarios })).ToList();
}

public partial class AsistenciaController
{
    public sealed partial class FilaSemana
    {
        [System.Text.Json.Serialization.JsonIgnore] public int ExpedienteId => Id;
    }

    /// <summary>
    /// Any failure of the existence query is reported as false rather than thrown.
    /// </summary>
    private static async Task<bool> TablaFirmaAsync(SqlConnection db)
    {
        try
        {
            return (await db.QueryFirstOrDefaultAsync<int>(
                "SELECT CASE WHEN OBJECT_ID('AsistenciaCierreFirma','U') IS NULL THEN 0 ELSE 1 END;")) == 1;
        }
        catch { return false; }
    }
}
