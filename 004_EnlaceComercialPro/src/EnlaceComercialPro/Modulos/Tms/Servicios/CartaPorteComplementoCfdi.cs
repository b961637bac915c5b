/*
 * Checks whether a document already has a complement reference through its inventory movement and,
 * when allowed, links one inside a transaction. AsegurarAsync first resolves the movement from the
 * folder and transaction. It falls back to the document's own movement rows and reports configured
 * when a reference is counted. It opens a transaction only when no movement id is found and
 * configurar is true. There it requires the active definition, reuses or creates the reference,
 * and links it to the document.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>Complemento Carta Porte (definicion ECP) de los documentos CFDI.</summary>
public static partial class CartaPorteComplementoCfdi
{
    public const string NombreDefinicion = "Carta Porte ECP";

    public const string Plantilla = "ObtenerCadena{TransportV3.XMLComplemento}";

    /// <summary>
    /// Asegura un <c>COMPLEMENTOSREF</c> que apunte a la definicion ECP activa (por documento;
    /// solo si no tiene uno ya).
    /// <paramref name="configurar"/> decide si solo se reporta o tambien se corrige.
    /// </summary>
    public static async Task<Resultado> AsegurarAsync(SqlConnection db, long documentId, bool configurar)
    {
        // Opens the connection only when it is not already open, so a caller's open connection is
        // reused; nothing here closes it.
        if (db.State != System.Data.ConnectionState.Open)
        {
            await db.OpenAsync();
        }

        (long Identity, long FolderCode, long TransaccionId) doc = await Cfdi33Compras.LeerDocumentoAsync(db, documentId);
        // An Identity of zero or less is treated as the document being absent.
        if (doc.Identity <= 0)
        {
            return new CartaPorteComplementoCfdi.Resultado(false, "El documento no aparece en GENERALESCONT.", false);
        }

        long inventMovId = await TimbradoCfdi.LeerInventMovIdAsync(db, doc.FolderCode, doc.TransaccionId);
        // A positive id from the folder and transaction takes precedence; the document's own
        // movement rows are consulted only when this yields zero or less.
        if (inventMovId > 0)
        {
            int tieneRef = await Cfdi33Compras.ContarRefsComplementosAsync(db, inventMovId);
            if (tieneRef > 0)
            {
                return new CartaPorteComplementoCfdi.Resultado(true, "Complemento Carta Porte ya configurado.", true);
            }
            // A movement without a counted reference is only reported as unconfigured, never
            // fixed, even when configurar is true.
            string id = await CartaPorteComplementoCfdi.DescribirReferenciaAsync(db, inventMovId);
            return new CartaPorteComplementoCfdi.Resultado(false, "Complemento Carta Porte sin configurar (definición " + id + " declarada sin referencia contable).", false);
        }

        (int Filas, long InventMovId) movs = await Cfdi33Compras.LeerInventMovsDocumentoAsync(db, doc.Identity);
        // Exactly one movement row is required; zero rows and several rows both end here.
        if (movs.Filas != 1)
        {
            return new CartaPorteComplementoCfdi.Resultado(false, "Sin INVENTMOVS para el documento.", false);
        }

        if (movs.InventMovId > 0)
        {
            int tieneRef = await Cfdi33Compras.ContarRefsComplementosAsync(db, movs.InventMovId);
            if (tieneRef > 0)
            {
                return new CartaPorteComplementoCfdi.Resultado(true, "Complemento Carta Porte ya configurado.", true);
            }
            string id = await CartaPorteComplementoCfdi.DescribirReferenciaAsync(db, movs.InventMovId);
            return new CartaPorteComplementoCfdi.Resultado(false, "Complemento Carta Porte sin configurar (definición " + id + " declarada sin referencia contable).", false);
        }

        // Reaching this point means the single movement row has no positive id; without permission
        // the method returns Ok with Configurado false and writes nothing.
        if (!configurar)
        {
            return new CartaPorteComplementoCfdi.Resultado(true, "No configurado: falta génesis (definición ECP + referencia con CÉDULA por cada documento). Configurarlo de verdad rompería las autorizadas de Zalvaria.", false);
        }

        using SqlTransaction tx = (SqlTransaction)await db.BeginTransactionAsync();
        int definicion = await Cfdi33Compras.LeerComplementoActivoAsync(db, tx);
        // A negative result means there is no active definition; the rollback leaves nothing
        // written.
        if (definicion < 0)
        {
            await tx.RollbackAsync();
            return new CartaPorteComplementoCfdi.Resultado(false, "Sin definicion \"Carta Porte ECP\" en COMPLEMENTOS/COMPLEMENTOSDEF (correr Migracion Fase 2 Cap. 7).", false);
        }

        long refId = await Cfdi33Compras.LeerRefComplementoAsync(db, tx);
        // An existing reference is reused; one is created in the same transaction only when none
        // is found, so it is discarded if the commit is never reached.
        if (refId <= 0)
        {
            refId = await Cfdi33Compras.CrearRefComplementoAsync(db, tx, "CPASSIS", "XMLCPASSIS");
        }

        int filas = await Cfdi33Compras.EnlazarRefComplementoAsync(db, tx, refId, doc.Identity);
        await tx.CommitAsync();
        // When the link affects zero rows, the method calls itself with configurar false, which
        // cannot reach the transaction again, so the reply reflects what is stored; any other row
        // count is reported as assigned.
        return filas == 0 ? await CartaPorteComplementoCfdi.AsegurarAsync(db, documentId, false) : new CartaPorteComplementoCfdi.Resultado(true, "Complemento Carta Porte asignado.", true);
    }

    /// <summary>
    /// Prefers the trimmed text read for the id and falls back to the number itself, e.g. blank
    /// text for id 42 gives "42".
    /// </summary>
    private static async Task<string> DescribirReferenciaAsync(SqlConnection db, long id)
    {
        string text = await Cfdi33Compras.LeerClaveGlobalDocAsync(db, id);
        if (!string.IsNullOrWhiteSpace(text))
        {
            return text.Trim();
        }
        return $"{id}";
    }

    /// <summary>
    /// Ok and Configurado vary independently: the report-only path returns Ok true with Configurado
    /// false.
    /// </summary>
    public static Task<Resultado> ConstruirYTimbrarAsync(SqlConnection db, long documentId, bool configurar) => AsegurarAsync(db, documentId, configurar);

    public sealed record Resultado(bool Ok, string Mensaje, bool Configurado);
}
