/*
 * The document-number check of FacturasSDKController.EstadosYValidacion (POST validar-documentos), written from its
 * caller: one parameterised query over the pasted numbers and the caller's client id. Its statement
 * is not in the source (ValidarDocumentosSql is a compile-only stand-in), so the check does not run here.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.ExtensionMethods;

public static class ValidarDocumentosDatos
{
    // One row per document found, with its ClienteId; the caller refuses the call when any row
    // belongs to another client.
    public static Task<IEnumerable<dynamic>> ValidarDocumentosAsync(this SqlConnection db, IReadOnlyList<string> documentos, long? clienteId)
        => db.QueryAsync<dynamic>(ValidarDocumentosSql.PorDocumentosYCliente, new { documentos, clienteId });
}

/* Compile-only stand-in: the statement of the document-number check is not in the source; it answers "". */
internal static class ValidarDocumentosSql
{
    internal static string PorDocumentosYCliente => "";
}
