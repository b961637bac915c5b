/*
 * Links a CRM prospect to a customer company in the accounting database and records that link
 * locally. VincularAsync reads the prospect, then stops early if it is missing or already
 * converted. Otherwise it looks up the customer first by the stored BusinessEntityID and then by
 * the upper-cased, trimmed RFC. With no match it returns prefilled data for registration. With a
 * match it creates or updates the Empresas row scoped to the active accounting database, writes
 * the link back onto the prospect and runs the backfiller, reporting every outcome through
 * VinculoResultado rather than by throwing.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>
/// Une un prospecto CRM con un cliente real de Lorlerel, por EMPRESA (no por persona):
/// una empresa = un único cliente. Localiza el cliente por su ID enlazado o por RFC y
/// crea o actualiza la ficha de la empresa en el CRM.
/// </summary>
public class VinculacionClienteService : IVinculacionClienteService
{
    /// <summary>
    /// Source of the CRM connection; the prospect read, the column probe, the upsert and the
    /// prospect update all run on the one connection opened per call.
    /// </summary>
    private readonly ICrmDbContext _crmDb;
    /// <summary>
    /// Supplies both the accounting connection string and the name of the active accounting
    /// database, which is stored as TenantCodigo.
    /// </summary>
    private readonly ICompanyContext _lorlerel;
    private readonly ILogger<VinculacionClienteService> _logger;
    /// <summary>
    /// Completes the prospect's pending links after conversion; a failure here is only logged.
    /// </summary>
    private readonly EnlaceComercialPro.Modulos.Crm.Servicios.Empresas.IEmpresaLinkBackfiller _backfiller;

    // Cliente Lorlerel por empresa: orgCustomer + orgBusinessEntity + orgBusinessEntityMainInfo.
    private const string SelectClienteLorlerel = @"
            SELECT b.BusinessEntityID,
                   ISNULL(NULLIF(LTRIM(RTRIM(b.OfficialName)),''), b.CommercialName) AS RazonSocial,
                   b.CommercialName AS NombreComercial,
                   m.OfficialNumber AS RFC,
                   m.BusinessEntityPhone AS Telefono, m.BusinessEntityEmail AS Email,
                   m.AddressFiscalCity AS Ciudad, m.AddressFiscalStateProvince AS Estado,
                   m.AddressFiscalZipCode AS CodigoPostal
            FROM orgCustomer c WITH (NOLOCK)
            INNER JOIN orgBusinessEntity b WITH (NOLOCK) ON b.BusinessEntityID = c.BusinessEntityID
            LEFT  JOIN orgBusinessEntityMainInfo m WITH (NOLOCK) ON m.BusinessEntityID = b.BusinessEntityID";

    public VinculacionClienteService(
        ICrmDbContext crmDb,
        ICompanyContext lorlerel,
        ILogger<VinculacionClienteService> logger,
        EnlaceComercialPro.Modulos.Crm.Servicios.Empresas.IEmpresaLinkBackfiller backfiller)
    {
        _crmDb = crmDb;
        _lorlerel = lorlerel;
        _logger = logger;
        _backfiller = backfiller;
    }

    /// <summary>Resultado de leer el prospecto origen desde la BD del CRM.</summary>
    private sealed class Prospecto
    {
        public int IdProspecto { get; set; }
        public string? Nombre { get; set; }
        public string? Empresa { get; set; }
        public string? Correo { get; set; }
        public string? Telefono { get; set; }
        public string? RFC { get; set; }
        public string? Ciudad { get; set; }
        /// <summary>
        /// Stored link to the accounting customer; when positive it is tried before the RFC match.
        /// </summary>
        public int? BusinessEntityID { get; set; }
        /// <summary>
        /// A positive value means the prospect is already converted and short-circuits
        /// VincularAsync.
        /// </summary>
        public int? IdEmpresaConvertida { get; set; }
    }

    /// <summary>Datos del cliente Lorlerel tal como se enlazan/crean.</summary>
    private sealed class ClienteLorlerel
    {
        public int BusinessEntityID { get; set; }
        /// <summary>
        /// Filled by the query with the trimmed OfficialName, or with CommercialName when that is
        /// blank.
        /// </summary>
        public string? RazonSocial { get; set; }
        public string? NombreComercial { get; set; }
        /// <summary>
        /// Stored as-is in the accounting database; it is trimmed and upper-cased before being
        /// written to Empresas, so " abc1 " becomes "ABC1".
        /// </summary>
        public string? RFC { get; set; }
        public string? Telefono { get; set; }
        public string? Email { get; set; }
        public string? Ciudad { get; set; }
        public string? Estado { get; set; }
        public string? CodigoPostal { get; set; }
    }

    /// <summary>
    /// Returns Ok=false with a message for a missing prospect, an empty connection string or a
    /// query or save error; otherwise Ok=true with YaVinculado, NecesitaAlta or Vinculado set.
    /// </summary>
    public async Task<VinculoResultado> VincularAsync(int idProspecto, string usuario)
    {
        using var c = _crmDb.OpenConnection();

        // 1) Leer el prospecto del CRM y validar estado/duplicado.
        Prospecto? pr;
        pr = await c.QueryFirstOrDefaultAsync<Prospecto>(@"
                SELECT IdProspecto, Nombre, Empresa, Correo, Telefono, RFC, Ciudad,
                       BusinessEntityID, IdEmpresaConvertida
                FROM Prospectos WHERE IdProspecto = @id",
            new { id = idProspecto });
        if (pr == null)
            return new VinculoResultado { Ok = false, Mensaje = "No se encontró el prospecto." };

        // The "is > 0" pattern treats null and zero alike, so only a positive ID counts as an
        // existing conversion.
        if (pr.IdEmpresaConvertida is > 0)
            return new VinculoResultado
            {
                Ok = true,
                YaVinculado = true,
                IdEmpresa = pr.IdEmpresaConvertida,
                BusinessEntityID = pr.BusinessEntityID,
                Mensaje = "El prospecto ya está vinculado a una empresa."
            };

        // Normaliza RFC en MAYÚSCULAS/trim — Lorlerel guarda el RFC tal como entra y el
        // enlace es case-sensitive; un RFC capturado en minúsculas no empataba.
        var rfcNorm = (pr.RFC ?? "").Trim().ToUpperInvariant();
        // Prefill pensado para la ALTA: la empresa es la "Empresa", no la persona de contacto
        // (la captura del modal usa Empresa como razón social y a la persona como contacto).
        var prefill = new
        {
            idProspecto = pr.IdProspecto,
            nombre = string.IsNullOrWhiteSpace(pr.Empresa) ? pr.Nombre : pr.Empresa,
            rfc = rfcNorm, telefono = pr.Telefono, email = pr.Correo, ciudad = pr.Ciudad
        };

        // 2) Localizar el cliente Lorlerel de esa empresa (por ID enlazado o RFC).
        var epPc = _lorlerel.ConnectionString;
        // Ends the call before any accounting query when no connection string is available for the
        // prospect's company.
        if (string.IsNullOrWhiteSpace(epPc))
            return new VinculoResultado { Ok = false, Mensaje = "No se pudo resolver la empresa de Lorlerel del prospecto. Verifica el nombre de la empresa y reintenta." };

        ClienteLorlerel? cli = null;
        try
        {
            // The accounting connection is disposed when the try block ends, before any CRM writes
            // begin.
            using var cPc = new SqlConnection(epPc);
            // (1) Ya enlazado por BusinessEntityID.
            if (pr.BusinessEntityID is > 0)
            {
                // Yields null when the stored ID no longer matches a customer, which lets the RFC
                // lookup below run as a fallback.
                cli = await cPc.QueryFirstOrDefaultAsync<ClienteLorlerel>(
                    SelectClienteLorlerel + " WHERE b.BusinessEntityID = @be", new { be = pr.BusinessEntityID.Value });
            }
            // (2) Match por RFC normalizado (upper/trim).
            if (cli == null && !string.IsNullOrWhiteSpace(rfcNorm))
            {
                // The stored side gets the same trim and upper-casing, so a value saved as "abc1 "
                // matches the normalized input "ABC1".
                cli = await cPc.QueryFirstOrDefaultAsync<ClienteLorlerel>(
                    SelectClienteLorlerel + @" WHERE UPPER(LTRIM(RTRIM(m.OfficialNumber))) = @rfc",
                    new { rfc = rfcNorm });
            }
        }
        catch (Exception qex)
        {
            // Nothing has been written yet, so a lookup failure simply returns Ok=false with the
            // exception text.
            _logger.LogWarning(qex, "Vincular prospecto: no se pudo consultar el cliente Lorlerel del prospecto {Id}", idProspecto);
            return new VinculoResultado { Ok = false, Mensaje = "No se pudo consultar el cliente Lorlerel de esa empresa: " + qex.Message };
        }

        // 3) Sin cliente en Lorlerel para esa empresa → se prellena para dar de ALTA.
        if (cli == null)
        {
            // The message depends on whether an RFC was captured: without one, the user is asked
            // to enter it before registering.
            return new VinculoResultado
            {
                Ok = true,
                NecesitaAlta = true,
                Prefill = prefill,
                Mensaje = string.IsNullOrWhiteSpace(rfcNorm)
                    ? "No hay cliente en Lorlerel con ese nombre. Captura el RFC para poder darlo de alta."
                    : "No hay cliente en Lorlerel con este RFC. Se prellenó el formulario para darlo de alta."
            };
        }

        // 4) Resolver la empresa local del CRM (alta o actualización en Empresas), enlazar
        //    el prospecto y completar los enlaces pendientes.
        var clienteActual = _lorlerel.EmpresaActual; // nombre id de la BD Lorlerel activa
        // If the probe itself throws, the optional columns stay off and the upsert uses only the
        // base columns.
        bool columnasExtendidas = false;
        try
        {
            // Returns 1 only when all three columns exist; a partial set counts as absent.
            columnasExtendidas = await c.ExecuteScalarAsync<int>(
                "SELECT CASE WHEN COL_LENGTH('Empresas','NombreComercial') IS NOT NULL AND COL_LENGTH('Empresas','Estado') IS NOT NULL AND COL_LENGTH('Empresas','CodigoPostal') IS NOT NULL THEN 1 ELSE 0 END;") > 0;
        }
        catch { }

        // Fixed fragments chosen by the probe and spliced into the SQL text; they are empty when
        // the optional columns are absent.
        var extCols = columnasExtendidas ? ", NombreComercial, Estado, CodigoPostal" : "";
        var extVals = columnasExtendidas ? ", @NombreComercial, @Estado, @CodigoPostal" : "";
        var extSet  = columnasExtendidas ? "NombreComercial = ISNULL(@NombreComercial, NombreComercial), Estado = ISNULL(@Estado, Estado), CodigoPostal = ISNULL(@CodigoPostal, CodigoPostal)," : "";

        // The lookup prefers a row with the same BusinessEntityID over one that matches only by
        // RFC, and an empty RFC never matches. An insert uses the same value for Nombre and
        // RazonSocial. An update overwrites BusinessEntityID and RazonSocial, keeps the old Rfc
        // when the new one is blank, and fills Telefono, Email and Ciudad only where they are
        // still null. extSet ends in a comma, so the SET list stays valid with or without it.
        var upsertEmpresaSql = $@"
            DECLARE @IdEmpresa INT;
            SELECT TOP (1) @IdEmpresa = IdEmpresa
            FROM Empresas
            WHERE TenantCodigo = @EmpresaOrigen
              AND (BusinessEntityID = @BusinessEntityID OR (Rfc = @RFC AND @RFC IS NOT NULL AND @RFC <> ''))
            ORDER BY CASE WHEN BusinessEntityID = @BusinessEntityID THEN 0 ELSE 1 END;

            IF @IdEmpresa IS NULL
            BEGIN
                INSERT INTO Empresas (TenantCodigo, BusinessEntityID, Nombre, RazonSocial, Rfc, Telefono, Email, Ciudad, CreadoPor, FechaCreacion{extCols})
                VALUES (@EmpresaOrigen, @BusinessEntityID, @RazonSocial, @RazonSocial, NULLIF(@RFC,''), @Telefono, @Email, @Ciudad, @Usuario, GETDATE(){extVals});
                SET @IdEmpresa = CAST(SCOPE_IDENTITY() AS INT);
            END
            ELSE
            BEGIN
                UPDATE Empresas SET
                    BusinessEntityID  = @BusinessEntityID,
                    RazonSocial       = @RazonSocial,
                    Rfc               = ISNULL(NULLIF(LTRIM(RTRIM(@RFC)),''), Rfc),
                    Telefono          = ISNULL(Telefono, @Telefono),
                    Email             = ISNULL(Email, @Email),
                    Ciudad            = ISNULL(Ciudad, @Ciudad),
                    {extSet}
                    ModificadoPor     = @Usuario,
                    FechaModificacion = GETDATE()
                WHERE IdEmpresa = @IdEmpresa;
            END

            SELECT @IdEmpresa;";

        int idEmpresa;
        try
        {
            // RazonSocial falls back to the prefill name (company, else contact, else empty). RFC
            // prefers the normalized accounting value, else the prospect's normalized RFC.
            idEmpresa = await c.ExecuteScalarAsync<int>(upsertEmpresaSql, new
            {
                BusinessEntityID = cli.BusinessEntityID,
                RazonSocial = !string.IsNullOrWhiteSpace(cli.RazonSocial) ? cli.RazonSocial : (prefill.nombre ?? ""),
                NombreComercial = cli.NombreComercial,
                RFC = string.IsNullOrWhiteSpace(cli.RFC) ? rfcNorm : cli.RFC.Trim().ToUpperInvariant(),
                Telefono = cli.Telefono, Email = cli.Email, Ciudad = cli.Ciudad, Estado = cli.Estado, CodigoPostal = cli.CodigoPostal,
                Usuario = usuario, EmpresaOrigen = clienteActual
            });

            // Writing both IDs marks the prospect as converted, so a later call returns
            // YaVinculado without touching the accounting database.
            await c.ExecuteAsync(@"
                UPDATE Prospectos SET
                    BusinessEntityID    = @be,
                    IdEmpresaConvertida = @e,
                    FechaModificacion   = GETDATE()
                WHERE IdProspecto = @id;",
                new { e = idEmpresa, be = cli.BusinessEntityID, id = idProspecto });

            try
            {
                // Runs after the prospect update so it sees the new link; its errors do not undo
                // the link or change the result.
                await _backfiller.BackfillAsync(idProspecto);
            }
            catch (Exception bex)
            {
                _logger.LogWarning(bex, "Vincular prospecto: no se pudieron completar los enlaces del prospecto {Id}", idProspecto);
            }
        }
        catch (Exception ex)
        {
            // Reached when the upsert or the prospect update throws; the caller receives Ok=false
            // with the exception text.
            _logger.LogError(ex, "Vincular prospecto: fallo al enlazar el prospecto {Id} con la empresa {Cli}", idProspecto, cli.BusinessEntityID);
            return new VinculoResultado { Ok = false, Mensaje = "No se pudo vincular la empresa: " + ex.Message };
        }

        _logger.LogInformation("[CRM-TRACE] Prospecto vinculado: p={P} be={BE} empresa={IdEmpresa}",
            idProspecto, cli.BusinessEntityID, idEmpresa);
        // Reports the accounting RazonSocial as read, not the fallback name that may have been
        // saved to Empresas.
        return new VinculoResultado
        {
            Ok = true,
            Vinculado = true,
            IdEmpresa = idEmpresa,
            BusinessEntityID = cli.BusinessEntityID,
            RazonSocial = cli.RazonSocial,
            Mensaje = $"Vinculado a «{cli.RazonSocial}» (BusinessEntityID {cli.BusinessEntityID})."
        };
    }
}
