/*
 * Builds the pre-fill suggestions in two independent steps: a database read of the active
 * company's contact fields, then a read of the configured file for tax ID and legal name. Each
 * step has its own catch-all block, so a failure in one leaves only its own fields empty.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Obtención de los datos con los que se pre-llena el registro de una
/// licencia ya emitida (caso de actualizar la versión instalada).
///
/// Fuentes:
///   - El registro activo de la empresa (Core.Empresas): nombre, correo y celular.
///   - El archivo indicado en la configuración: RFC y razón social.
/// </summary>
public static class LicenciaRegistroDatos
{
    /// <summary>
    /// Sugerencias de llenado. Campos vacíos cuando no hay origen válido.
    /// </summary>
    public sealed record Sugerencias(
        string Rfc,
        string RazonSocial,
        string Nombre,
        string Correo,
        string Celular);

    /// <summary>
    /// Lee los datos actuales de la empresa y del archivo configurado.
    /// </summary>
    public static async Task<Sugerencias> LeerAsync(IConfiguration cfg)
    {
        var rfc = "";
        var razonSocial = "";
        var nombre = "";
        var correo = "";
        var celular = "";

        try
        {
            var cs = cfg.GetConnectionString("EnlaceComercialConnection");
            // Without a connection string the database step is skipped and name, e-mail and phone
            // stay empty.
            if (cs is not null)
            {
                await using var conn = new SqlConnection(cs);
                dynamic? fila = await conn.QueryFirstOrDefaultAsync(
                    "SELECT TOP 1 Rfc, RazonSocial, Nombre, Email, Celular " +
                    "FROM Core.Empresas " +
                    "WHERE EsEmpresaActiva = 1 AND Estatus = 1");

                if (fila is not null)
                {
                    nombre = Celda(fila, "Nombre");
                    correo = Celda(fila, "Email");
                    celular = Celda(fila, "Celular");
                }
            }
        }
        catch
        {
            // Sin empresa activa todavía: las sugerencias quedan vacías.
        }

        try
        {
            var archivo = cfg.GetValue<string?>(
                "Licenciamiento:ContactoProveedorArchivo", null);
            // A blank or missing setting skips the file; the tuple is assigned only after the read
            // completes, so a throwing read leaves both fields empty.
            if (!string.IsNullOrWhiteSpace(archivo))
            {
                (rfc, razonSocial) = await Licenciamiento.ContactoProveedor.LeerAsync(archivo);
            }
        }
        catch
        {
            // Sin archivo legible: las sugerencias quedan vacías.
        }

        // The phone keeps only its digits, so "(55) 1234-5678" becomes "5512345678".
        return new Sugerencias(rfc, razonSocial, nombre, correo,
            new string(celular.Where(char.IsDigit).ToArray()));
    }

    private static string Celda(IDictionary<string, object?> fila, string campo)
    {
        // Returns "" when the column is absent or its value is not a string, such as null;
        // otherwise the text trimmed.
        if (!fila.TryGetValue(campo, out var valor)) return "";
        return valor is string texto ? texto.Trim() : "";
    }
}
