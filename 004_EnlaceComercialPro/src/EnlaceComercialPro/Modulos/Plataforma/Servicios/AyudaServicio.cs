/*
 * Thin service that builds a new SqlConnection from the current company's connection string on
 * every call and hands it to AyudaDatos. As a result, help topics are always read and written in
 * that company's database. No connection or state is shared between calls.
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public sealed class AyudaServicio
{
    private readonly ICompanyContext _empresa;
    public AyudaServicio(ICompanyContext empresa) { _empresa = empresa; }

    // ---- sugerencias ----
    public async Task<List<AyudaTema>> TemasAsync(string clave)
    {
        // `await using` disposes the connection once the awaited AyudaDatos call completes, so each
        // request gets its own short-lived connection.
        await using var conn = new SqlConnection(_empresa.ConnectionString);
        return await AyudaDatos.TemasAsync(conn, clave);
    }

    // ---- admin ----
    public async Task<List<AyudaFila>> TodasAsync()
    {
        await using var conn = new SqlConnection(_empresa.ConnectionString);
        return await AyudaDatos.TodasAsync(conn);
    }

    /// <summary>
    /// Title and content arrive as separate arguments; from the request only Id, ClaveModulo, Orden
    /// and Activo are passed on.
    /// </summary>
    public async Task<bool> GuardarAsync(AyudaRequest req, string titulo, string contenido)
    {
        await using var conn = new SqlConnection(_empresa.ConnectionString);
        return await AyudaDatos.GuardarAsync(conn, req.Id, req.ClaveModulo, titulo, contenido, req.Orden, req.Activo);
    }

    public async Task<bool> EliminarAsync(int id)
    {
        await using var conn = new SqlConnection(_empresa.ConnectionString);
        return await AyudaDatos.EliminarAsync(conn, id);
    }
}
