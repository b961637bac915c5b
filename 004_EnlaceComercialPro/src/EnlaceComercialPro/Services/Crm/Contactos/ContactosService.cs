/*
 * Reads and writes contact rows through Dapper, opening a connection from the injected context in
 * each method and disposing it when that method ends. Listing and single reads left-join the
 * company and prospect tables so each result also carries the company's business name and the
 * prospect's name. Saving either updates or inserts one row. Saving and MarcarPrincipalAsync both
 * clear the principal flag on the company's other contacts, so these writes leave at most one
 * principal contact per company.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Contactos
{
    /// <summary>CRUD de ECRMP_Contactos — directorio unificado de personas.</summary>
    public class ContactosService : IContactosService
    {
        private readonly ICrmDbContext _db;

        public ContactosService(ICrmDbContext db)
        {
            _db = db;
        }

        /// <summary>
        /// Every filter is optional: a null or blank texto, a null idEmpresa or a null idProspecto
        /// switches its clause off, and the remaining clauses combine with AND. Principal contacts
        /// come first, then contacts are sorted by name.
        /// </summary>
        public async Task<IEnumerable<ContactoFull>> ListarAsync(string? texto, int? idEmpresa, int? idProspecto)
        {
            using var c = _db.OpenConnection();
            const string sql = @"
                SELECT c.IdContacto, c.IdEmpresa, c.IdProspecto, c.Nombre, c.Puesto,
                       c.Correo, c.Telefono, c.EsPrincipal, c.Notas, c.FechaCreacion,
                       e.RazonSocial AS EmpresaRazon,
                       p.Nombre AS ProspectoNombre
                FROM ECRMP_Contactos c
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = c.IdEmpresa
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
                WHERE (@texto IS NULL
                       OR c.Nombre LIKE @likeTexto
                       OR c.Puesto LIKE @likeTexto
                       OR c.Correo LIKE @likeTexto
                       OR c.Telefono LIKE @likeTexto
                       OR e.RazonSocial LIKE @likeTexto)
                  AND (@idEmpresa IS NULL OR c.IdEmpresa = @idEmpresa)
                  AND (@idProspecto IS NULL OR c.IdProspecto = @idProspecto)
                ORDER BY c.EsPrincipal DESC, c.Nombre";

            // likeTexto is always built but is only consulted when texto is not blank. For
            // example, "ana" becomes "%ana%" and matches name, position, email, phone or company
            // name. A value of "  " sets @texto to NULL and returns every contact.
            return await c.QueryAsync<ContactoFull>(sql, new
            {
                texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
                likeTexto = $"%{texto}%",
                idEmpresa,
                idProspecto
            });
        }

        /// <summary>
        /// Returns null when no contact has that id. The LEFT JOINs leave EmpresaRazon or
        /// ProspectoNombre null for a contact without a company or a prospect.
        /// </summary>
        public async Task<ContactoFull?> GetAsync(int idContacto)
        {
            using var c = _db.OpenConnection();
            const string sql = @"
                SELECT c.IdContacto, c.IdEmpresa, c.IdProspecto, c.Nombre, c.Puesto,
                       c.Correo, c.Telefono, c.EsPrincipal, c.Notas, c.FechaCreacion,
                       e.RazonSocial AS EmpresaRazon,
                       p.Nombre AS ProspectoNombre
                FROM ECRMP_Contactos c
                LEFT JOIN ECRMP_Empresas e ON e.IdEmpresa = c.IdEmpresa
                LEFT JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
                WHERE c.IdContacto = @id";
            return await c.QueryFirstOrDefaultAsync<ContactoFull>(sql, new { id = idContacto });
        }

        public async Task<int> GuardarAsync(ContactoReq req)
        {
            using var c = _db.OpenConnection();

            // An IdContacto that is null, zero or negative means a new contact and goes to the
            // INSERT below. A positive id updates that row and is returned as is.
            if (req.IdContacto.HasValue && req.IdContacto.Value > 0)
            {
                const string upd = @"
                    UPDATE ECRMP_Contactos SET
                        IdEmpresa = @IdEmpresa, IdProspecto = @IdProspecto,
                        Nombre = @Nombre, Puesto = @Puesto,
                        Correo = @Correo, Telefono = @Telefono,
                        EsPrincipal = @EsPrincipal, Notas = @Notas
                    WHERE IdContacto = @IdContacto";
                await c.ExecuteAsync(upd, req);

                // Si EsPrincipal = true, bajarle al resto de contactos de la misma empresa.
                if (req.EsPrincipal && req.IdEmpresa.HasValue)
                {
                    const string upd2 = @"
                        UPDATE ECRMP_Contactos SET EsPrincipal = 0
                        WHERE IdEmpresa = @ie AND IdContacto <> @ic";
                    // Excluding the saved contact's own id keeps the flag the UPDATE above just
                    // set. When IdEmpresa is null nothing is demoted, because contacts are only
                    // grouped by company.
                    await c.ExecuteAsync(upd2, new { ie = req.IdEmpresa.Value, ic = req.IdContacto.Value });
                }

                return req.IdContacto.Value;
            }

            const string ins = @"
                    INSERT INTO ECRMP_Contactos
                        (IdEmpresa, IdProspecto, Nombre, Puesto, Correo, Telefono, EsPrincipal, Notas, FechaCreacion)
                    OUTPUT INSERTED.IdContacto
                    VALUES (@IdEmpresa, @IdProspecto, @Nombre, @Puesto, @Correo, @Telefono, @EsPrincipal, @Notas, GETDATE())";
            // FechaCreacion comes from the database clock, and OUTPUT INSERTED.IdContacto returns
            // the new identity.
            int nuevo = await c.ExecuteScalarAsync<int>(ins, req);

            // Same demotion as on update, and it can only run after the insert because the new id
            // is needed to spare the new row.
            if (req.EsPrincipal && req.IdEmpresa.HasValue)
            {
                const string upd2 = @"
                        UPDATE ECRMP_Contactos SET EsPrincipal = 0
                        WHERE IdEmpresa = @ie AND IdContacto <> @ic";
                await c.ExecuteAsync(upd2, new { ie = req.IdEmpresa.Value, ic = nuevo });
            }

            return nuevo;
        }

        public async Task EliminarAsync(int idContacto)
        {
            using var c = _db.OpenConnection();
            await c.ExecuteAsync("DELETE FROM ECRMP_Contactos WHERE IdContacto = @id",
                new { id = idContacto });
        }

        /// <summary>
        /// Reads the contact's company first because the flag is reassigned among that company's
        /// contacts. A null result covers both a contact with no company and an unknown id; for an
        /// unknown id the else branch matches no row.
        /// </summary>
        public async Task MarcarPrincipalAsync(int idContacto)
        {
            using var c = _db.OpenConnection();
            // Necesitamos la empresa del contacto para reacomodar EsPrincipal.
            const string getEmpresa = "SELECT IdEmpresa FROM ECRMP_Contactos WHERE IdContacto = @id";
            int? idEmpresa = await c.QueryFirstOrDefaultAsync<int?>(getEmpresa, new { id = idContacto });

            if (idEmpresa.HasValue)
            {
                const string upd = @"
                    UPDATE ECRMP_Contactos SET EsPrincipal = CASE WHEN IdContacto = @id THEN 1 ELSE 0 END
                    WHERE IdEmpresa = @ie";
                // One CASE update sets 1 on the chosen contact and 0 on every other contact of the
                // company. For example, contacts 5, 8 and 9 of company 3 with id 8 end with only 8
                // as principal.
                await c.ExecuteAsync(upd, new { id = idContacto, ie = idEmpresa.Value });
            }
            else
            {
                // Sin empresa: no hay con quién reacomodar jerarquía, simplemente lo marca.
                await c.ExecuteAsync("UPDATE ECRMP_Contactos SET EsPrincipal = 1 WHERE IdContacto = @id",
                    new { id = idContacto });
            }
        }
    }
}
