/*
 * Reads, replaces and removes the company's own signature certificate row with Dapper. Dapper maps
 * value tuples by column position, so each query's column order must match its tuple's order.
 */
using Dapper;
using System;
using System.Data;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class FielDatos
{
    /// <summary>
    /// When no row exists, the result is the default tuple with every field null, not a null
    /// reference.
    /// </summary>
    public static Task<(string? Rfc, string? Nombre, byte[]? Certificado, DateTime? Carga)> PropiaAsync(IDbConnection db) =>
        db.QueryFirstOrDefaultAsync<(string?, string?, byte[]?, DateTime?)>("<SQL_FIEL_PROPIA>");

    public static Task<(string? NumeroCert, string? Emisor, byte[]? LlaveCifrada)> PorRfcAsync(IDbConnection db, string rfc) =>
        db.QueryFirstOrDefaultAsync<(string?, string?, byte[]?)>("<SQL_FIEL_POR_RFC>", new { r = rfc });

    /// <summary>Contraseña cifrada de la e.firma de un RFC; null si no hay.</summary>
    public static Task<byte[]?> ClaveCifradaAsync(IDbConnection db, string rfc) =>
        db.ExecuteScalarAsync<byte[]?>("<SQL_FIEL_CLAVE_POR_RFC>", new { r = rfc });

    /// <summary>Guarda la fila propia dentro de la transacción dada.</summary>
    public static async Task GuardarAsync(IDbConnection db, IDbTransaction tx, string rfc, byte[] certificado,
        byte[] llaveCifrada, byte[] claveCifrada, string numeroCert, string emisor)
    {
        // The delete runs before the insert on the same transaction, so replacing an RFC leaves a
        // single row, and the caller's commit or rollback covers both steps.
        await db.ExecuteAsync("<SQL_FIEL_BORRAR_RFC>", new { r = rfc }, tx);
        await db.ExecuteAsync("<SQL_FIEL_INSERTAR>",
            new { r = rfc, cer = certificado, key = llaveCifrada,
                  pass = claveCifrada, num = numeroCert, emi = emisor }, tx);
    }

    /// <summary>Quita la fila propia. Devuelve las filas afectadas.</summary>
    public static Task<int> QuitarAsync(IDbConnection db) => db.ExecuteAsync("<SQL_FIEL_QUITAR>");
}
