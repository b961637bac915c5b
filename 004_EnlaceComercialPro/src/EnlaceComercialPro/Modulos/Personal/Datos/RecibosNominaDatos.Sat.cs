/*
 * Written from its caller (ExpedientesRecibosSatController): whether dbo.NominasSat carries the SAT
 * status column, the employee whose receipts are checked (name and CURP of the file), and how many
 * of that employee's receipts stand in one SAT status (matched like the rest of this class).
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static partial class RecibosNominaDatos
{
    public static async Task<bool> EsquemaSatDisponibleAsync(IDbConnection db) =>
        await db.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN COL_LENGTH('dbo.NominasSat', 'Estado') IS NULL THEN 0 ELSE 1 END") == 1;

    /// <summary>(null, null) si el expediente no existe.</summary>
    public static Task<(string nombre, string curp)> DatosSujetoSatAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string nombre, string curp)>(
            "SELECT NombreCompleto, Curp FROM dbo.ExpedientesEmpleados WHERE Id = @id", new { id });

    public static Task<int> ContarSatPorSujetoAsync(IDbConnection db, string? nombre, string? curp, int estado) =>
        db.ExecuteScalarAsync<int>(
            $"SELECT COUNT(*) FROM dbo.NominasSat WHERE {FiltroEmpleado} AND Estado = @estado",
            new { curp, rfc = (string?)null, estado });
}
