/*
 * Clears, moves or removes the links that support, inventory and license tables hold to a prospect
 * (IdProspecto) or company (IdEmpresa), and builds an SQL catalog fragment for finding such a link
 * column. TablasReseteo drives ResetearAsync, and ReasignarProspectoAsync lists the same 13 tables
 * inline, so a new referencing table has to be added in both places. ResetearAsync,
 * ReasignarProspectoAsync and DesligarEmpresaAsync take the caller's connection and transaction
 * and never commit, open or close anything, so their writes commit or roll back together with the
 * caller's other work. EstamparEmpresaAsync is the only method here that runs outside a
 * transaction.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Soporte.Datos
{
    /// <summary>
    /// Introspección y actualización de las columnas que referencian prospecto/empresa
    /// en el sistema de soporte (Helpdesk, Inventory, Ads):
    ///
    /// - Fragmento SQL para detectar la columna referenciadora de soporte.
    /// - SQL de reseteo (set NULL por tabla) usado por el cascade de BD.
    /// - Reasignación de prospecto duplicado y desligado de empresa.
    /// </summary>
    public static class SoporteReferenciasDatos
    {
        // Tablas que referencian IdProspecto sin CONSTRAINT.
        public static readonly string[] TablasReseteo = new[] {
            "ECRMP_Tickets",
            "ECRMP_LicenciasVendidas",
            "ECRMP_TicketsEmail",
            "ECRMP_TicketsAdjuntos",
            "ECRMP_PreciosPorcentajeDolar",
            "ECRMP_Calculadora",
            "ECRMP_Videos",
            "ECRMP_TicketsBitacora",
            "ECRMP_Incidencias",
            "InvLikActivaciones",
            "InvLikInventarioLicencias",
            "InventarioLicencias",
            "approachlote"
        };

        /// <summary>
        /// Fragmento SQL (AND ... ) que comprueba que la columna indicada referencia por FK
        /// a una columna Id. Cierra los parens internos del llamador.
        /// </summary>
        public static string SqlEsTablaDeSoporte(string columnaNombre)
        {
            // A null name becomes an empty string, and each single quote is doubled so the value
            // stays inside the N'...' literal; for example O'Hara is emitted as N'O''Hara'.
            var nombre = (columnaNombre ?? string.Empty).Replace("'", "''");
            // Matches any foreign key whose referenced column is named Id and whose referencing
            // column has the given name, in any table. The fragment starts with AND and ends with
            // two parentheses: the first closes EXISTS, and the second closes a parenthesis the
            // caller must already have opened. Without that open parenthesis the combined SQL does
            // not parse.
            var sqlResult = $@"
              AND EXISTS (
                SELECT 1
                FROM sys.foreign_keys fk
                JOIN sys.foreign_key_columns fkc ON fkc.constraint_object_id = fk.object_id
                JOIN sys.columns pc              ON pc.object_id = fk.referenced_object_id AND pc.column_id = fkc.referenced_column_id
                JOIN sys.columns hc              ON hc.object_id = fk.parent_object_id     AND hc.column_id = fkc.parent_column_id
                WHERE pc.name = N'Id'
                  AND col_name(hc.object_id, hc.column_id) = N'{nombre}'
              ))";
            // The result is plain text that is meant to be concatenated into the caller's WHERE
            // clause. It is not a parameterised query, which is why the quote escaping above is
            // needed.
            return sqlResult;
        }

        /// <summary>
        /// Reseteo de las 13 tablas referenciantes: SET IdProspecto = NULL.
        /// Mantiene la integridad referencial antes del DELETE del registro origen.
        /// </summary>
        public static async Task ResetearAsync(IDbConnection c, IDbTransaction tx)
        {
            // The table names come only from the fixed TablasReseteo array, so interpolating them
            // into the SQL involves no outside input. Each table is a separate round trip on the
            // same transaction, and one failure rolls back every earlier update once the caller
            // aborts.
            foreach (var tabla in TablasReseteo)
            {
                // OBJECT_ID with type U skips any name that is not an existing user table in dbo,
                // so a database that lacks one of the 13 tables still completes the loop. The IS
                // NOT NULL filter limits the update to rows that still hold a prospect.
                await c.ExecuteAsync($"IF OBJECT_ID(N'dbo.{tabla}', N'U') IS NOT NULL UPDATE dbo.{tabla} SET IdProspecto = NULL WHERE IdProspecto IS NOT NULL", transaction: tx);
            }
        }

        /// <summary>
        /// Moves every row that points at the duplicate prospect to the surviving prospect, in the
        /// same 13 tables as TablasReseteo. There is no existence check here, so the whole batch
        /// needs every table to exist. Four inventory tables also rewrite their text IdEmpresa:
        /// blank becomes NULL, '12.0' goes through float to 12, and non-numeric text becomes NULL
        /// through TRY_CAST.
        /// </summary>
        public static Task ReasignarProspectoAsync(IDbConnection c, IDbTransaction tx, int idDuplicado, int idSobreviviente)
        {
            // TOSOLDInvLicSerProd usa IdEmpresa (sin IdProspecto): no forma parte del UPDATE.
            return c.ExecuteAsync(@"
                        UPDATE dbo.ECRMP_Tickets SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.ECRMP_LicenciasVendidas SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.ECRMP_TicketsEmail SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.ECRMP_TicketsAdjuntos SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.ECRMP_PreciosPorcentajeDolar SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.ECRMP_Calculadora SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.ECRMP_Videos SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.ECRMP_TicketsBitacora SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.ECRMP_Incidencias SET IdProspecto = @sobrev WHERE IdProspecto = @dup;
                        UPDATE dbo.InvLikActivaciones 
                           SET IdProspecto = @sobrev, 
                               IdEmpresa = CASE WHEN NULLIF(LTRIM(RTRIM(IdEmpresa)), '') IS NULL THEN NULL ELSE TRY_CAST(TRY_CAST(IdEmpresa AS float) AS int) END
                         WHERE IdProspecto = @dup;
                        UPDATE dbo.approachlote 
                           SET IdProspecto = @sobrev, 
                               IdEmpresa = CASE WHEN NULLIF(LTRIM(RTRIM(IdEmpresa)), '') IS NULL THEN NULL ELSE TRY_CAST(TRY_CAST(IdEmpresa AS float) AS int) END
                         WHERE IdProspecto = @dup;
                        UPDATE dbo.InvLikInventarioLicencias 
                           SET IdProspecto = @sobrev, 
                               IdEmpresa = CASE WHEN NULLIF(LTRIM(RTRIM(IdEmpresa)), '') IS NULL THEN NULL ELSE TRY_CAST(TRY_CAST(IdEmpresa AS float) AS int) END
                         WHERE IdProspecto = @dup;
                        UPDATE dbo.InventarioLicencias 
                           SET IdProspecto = @sobrev, 
                               IdEmpresa = CASE WHEN NULLIF(LTRIM(RTRIM(IdEmpresa)), '') IS NULL THEN NULL ELSE TRY_CAST(TRY_CAST(IdEmpresa AS float) AS int) END
                         WHERE IdProspecto = @dup;", new { dup = idDuplicado, sobrev = idSobreviviente }, tx);
        }

        /// <summary>
        /// This is the only method here without a transaction parameter. A null idProspecto is sent
        /// as a NULL parameter, so IdProspecto = NULL matches no rows.
        /// </summary>
        public static Task<int> EstamparEmpresaAsync(IDbConnection c, int? idProspecto)
        {
            // Dapper's ExecuteAsync gives back the count reported by the command, not the
            // IdEmpresa column the SELECT names.
            return c.ExecuteAsync("SELECT IdEmpresa FROM dbo.ECRMP_Empresas WHERE IdProspecto = @idProspecto",
                        new { idProspecto });
        }

        /// <summary>
        /// Detaches company idEmpresa from every table that references it, then deletes the company
        /// row as the final statement, so each reference is cleared or removed before the delete.
        /// Everything runs as one batch inside the caller's transaction.
        /// </summary>
        public static Task DesligarEmpresaAsync(IDbConnection c, IDbTransaction tx, int idEmpresa)
        {
            // Before any update, license serials for the company are copied into temp tables. They
            // come from ECRMP_Licencias, from TOSOLDInvLicSerProd (through IdEmpresa or Licencia,
            // whichever COL_LENGTH finds) and from licenses whose ClaveFinal matches the company's
            // Altas keys. This must happen first because nulling IdEmpresa afterwards would hide
            // those rows. COLLATE Modern_Spanish_CI_AI sets the collation for each comparison
            // against the temp table, and NOT IN skips serials already collected. COL_LENGTH and
            // OBJECT_ID checks choose which column or table to clear, for schemas that differ.
            return c.ExecuteAsync(@"
                        CREATE TABLE #tmp_borrar_licencias (NumeroSerie NVARCHAR(150), INDEX ix NONCLUSTERED (NumeroSerie));
                        CREATE TABLE #tmp_tosold_backup (NumeroSerie NVARCHAR(150), IdEmpresa INT, IdProspecto INT);
                        CREATE TABLE #tmp_tipTablesBackup (NumeroSerie NVARCHAR(150), IdEmpresa INT, IdProspecto INT);
                        INSERT INTO #tmp_tipTablesBackup (NumeroSerie, IdEmpresa, IdProspecto) SELECT NumeroSerie, IdEmpresa, IdProspecto FROM dbo.ECRMP_Licencias WHERE IdEmpresa = @id;
                        IF COL_LENGTH('dbo.TOSOLDInvLicSerProd', 'IdEmpresa') IS NOT NULL
                            INSERT INTO #tmp_tosold_backup SELECT NumeroSerie, IdEmpresa, NULL FROM dbo.TOSOLDInvLicSerProd WHERE TRY_CAST(IdEmpresa AS INT) = @id;
                        ELSE
                            INSERT INTO #tmp_tosold_backup SELECT NumeroSerie, NULL, NULLIF(TRY_CAST(Licencia AS INT), 0) FROM dbo.TOSOLDInvLicSerProd WHERE TRY_CAST(Licencia AS INT) = @id;
                        INSERT INTO #tmp_borrar_licencias (NumeroSerie) SELECT NumeroSerie FROM dbo.ECRMP_Licencias WHERE IdEmpresa = @id;
                        IF COL_LENGTH('dbo.TOSOLDInvLicSerProd', 'IdEmpresa') IS NOT NULL
                            INSERT INTO #tmp_borrar_licencias (NumeroSerie) SELECT NumeroSerie FROM dbo.TOSOLDInvLicSerProd WHERE TRY_CAST(IdEmpresa AS INT) = @id AND NumeroSerie COLLATE Modern_Spanish_CI_AI NOT IN (SELECT NumeroSerie FROM #tmp_borrar_licencias);
                        ELSE
                            INSERT INTO #tmp_borrar_licencias (NumeroSerie) SELECT NumeroSerie FROM dbo.TOSOLDInvLicSerProd WHERE TRY_CAST(Licencia AS INT) = @id AND NumeroSerie COLLATE Modern_Spanish_CI_AI NOT IN (SELECT NumeroSerie FROM #tmp_borrar_licencias);
                        INSERT INTO #tmp_borrar_licencias (NumeroSerie) SELECT NumeroSerie FROM dbo.ECRMP_Licencias WHERE ClaveFinal IN (SELECT a.Clave FROM dbo.ECRMP_Altas a JOIN dbo.ECRMP_Claves c ON c.Id = a.IdClave WHERE a.IdEmpresa = @id) AND NumeroSerie COLLATE Modern_Spanish_CI_AI NOT IN (SELECT NumeroSerie FROM #tmp_borrar_licencias);
                        IF EXISTS (SELECT 1 FROM dbo.ECRMP_Licencias WHERE IdEmpresa = @id)
                            UPDATE dbo.ECRMP_Licencias SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        ELSE IF COL_LENGTH('dbo.ECRMP_Licencias', 'IdProspecto') IS NOT NULL AND (SELECT IdProspecto FROM dbo.ECRMP_Empresas WHERE IdEmpresa = @id) IS NOT NULL AND EXISTS (SELECT 1 FROM dbo.ECRMP_Licencias WHERE IdProspecto = (SELECT IdProspecto FROM dbo.ECRMP_Empresas WHERE IdEmpresa = @id))
                            UPDATE dbo.ECRMP_Licencias SET IdEmpresa = NULL WHERE IdProspecto = (SELECT IdProspecto FROM dbo.ECRMP_Empresas WHERE IdEmpresa = @id);
                        ELSE
                            UPDATE dbo.ECRMP_Licencias SET IdEmpresa = NULL WHERE IdEmpresa IS NULL AND ClaveFinal IN (SELECT a.Clave FROM dbo.ECRMP_Altas a JOIN dbo.ECRMP_Claves c ON c.Id = a.IdClave WHERE a.IdEmpresa = @id);
                        IF COL_LENGTH('dbo.TOSOLDInvLicSerProd', 'IdEmpresa') IS NOT NULL
                            UPDATE dbo.TOSOLDInvLicSerProd SET IdEmpresa = NULL WHERE TRY_CAST(IdEmpresa AS INT) = @id OR NumeroSerie COLLATE Modern_Spanish_CI_AI IN (SELECT NumeroSerie FROM #tmp_borrar_licencias);
                        ELSE
                            UPDATE dbo.TOSOLDInvLicSerProd SET Licencia = NULL WHERE TRY_CAST(Licencia AS INT) = @id OR NumeroSerie COLLATE Modern_Spanish_CI_AI IN (SELECT NumeroSerie FROM #tmp_borrar_licencias);
                        UPDATE dbo.ECRMP_Incidencias SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Tickets SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_LicenciasVendidas SET IdEmpresa = NULL WHERE TRY_CAST(IdEmpresa AS INT) = @id;
                        UPDATE dbo.ECRMP_Calculadora SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_TicketsEmail SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_TicketsAdjuntos SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_PreciosPorcentajeDolar SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_TicketsBitacora SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Videos SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.InvCorInventarioDesglose SET IdEmpresa = NULL WHERE TRY_CAST(IdEmpresa AS INT) = @id;
                        UPDATE dbo.InvCorInventario SET IdEmpresa = NULL WHERE TRY_CAST(IdEmpresa AS INT) = @id;
                        UPDATE dbo.InvCorCelularesRecibosDetalle SET EmpresaId = NULL WHERE TRY_CAST(EmpresaId AS INT) = @id;
                        UPDATE dbo.InvCorCelularesRecibos SET EmpresaId = NULL WHERE TRY_CAST(EmpresaId AS INT) = @id;
                        UPDATE dbo.NewCatActivos SET EmpresaId = NULL WHERE TRY_CAST(EmpresaId AS INT) = @id;
                        UPDATE dbo.ECRMP_Claves SET ReferC = NULL WHERE TRY_CAST(ReferC AS INT) = @id;
                        UPDATE dbo.ECRMP_Altas SET IdEmpresa = NULL, IdEmpleado = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Empleados SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        DELETE FROM dbo.ECRMP_EmpleadosCertificaciones WHERE IdEmpleado IN (SELECT IdEmpleado FROM dbo.ECRMP_Empleados WHERE IdEmpresa = @id);
                        IF COL_LENGTH('dbo.InvLikInventarioLicencias', 'IdEmpresa') IS NOT NULL
                            UPDATE dbo.InvLikInventarioLicencias SET IdEmpresa = NULL WHERE TRY_CAST(IdEmpresa AS INT) = @id;
                        ELSE
                            UPDATE dbo.InvLikInventarioLicencias SET Licencia = NULL WHERE TRY_CAST(Licencia AS INT) = @id;
                        IF COL_LENGTH('dbo.InventarioLicencias', 'IdEmpresa') IS NOT NULL
                            UPDATE dbo.InventarioLicencias SET IdEmpresa = NULL WHERE TRY_CAST(IdEmpresa AS INT) = @id;
                        ELSE
                            UPDATE dbo.InventarioLicencias SET Licencia = NULL WHERE TRY_CAST(Licencia AS INT) = @id;
                        DELETE FROM dbo.ECRMP_EmpresasClientesFinales WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Altas SET IdEmpleado = NULL WHERE IdEmpleado IN (SELECT IdEmpleado FROM dbo.ECRMP_Empleados WHERE IdEmpresa = @id);
                        DELETE FROM dbo.ECRMP_EmpleadoListaBlanca WHERE IdEmpleado IN (SELECT IdEmpleado FROM dbo.ECRMP_Empleados WHERE IdEmpresa = @id);
                        DELETE FROM dbo.ECRMP_EmpleadosRecibos WHERE IdEmpleado IN (SELECT IdEmpleado FROM dbo.ECRMP_Empleados WHERE IdEmpresa = @id);
                        IF COL_LENGTH('dbo.ECRMP_Altas', 'IdEmpleado') IS NOT NULL
                            UPDATE dbo.ECRMP_Altas SET IdEmpleado = NULL WHERE IdEmpleado IN (SELECT IdEmpleado FROM dbo.ECRMP_Empleados WHERE IdEmpresa = @id);
                        UPDATE dbo.ECRMP_Claves SET ReferC = NULL WHERE TRY_CAST(ReferC AS INT) = @id;
                        IF OBJECT_ID('dbo.ECRMP_SAVLicencias', 'U') IS NOT NULL
                            UPDATE dbo.ECRMP_SAVLicencias SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        ELSE IF OBJECT_ID('dbo.ECRMP_SAV', 'U') IS NOT NULL
                            UPDATE dbo.ECRMP_SAV SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Empresas SET EmpleadoDirigeSoporte = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Empresas SET ContactoPrimarioSoporte = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Empresas SET ContactoAdmin = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Empresas SET ContactoAdminPagos = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Empresas SET ContactoCapacitacionesSAV = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Empresas SET ContactoAtencionPersonalizado = NULL WHERE IdEmpresa = @id;
                        IF OBJECT_ID('dbo.ECRMP_ChallengesFASE', 'U') IS NOT NULL
                            DELETE FROM dbo.ECRMP_ChallengesFASE WHERE IdEmpresa = @id;
                        IF COL_LENGTH('dbo.ECRMP_ChallengesFASEFechaAceptada', 'IdEmpresa') IS NOT NULL
                            DELETE FROM dbo.ECRMP_ChallengesFASEFechaAceptada WHERE IdEmpresa = @id;
                        DELETE FROM dbo.CanalesReferenciando WHERE IdEmpresa = @id OR Empresa = @id;
                        DELETE FROM dbo.ECRMP_EmpresasTeam WHERE IdEmpresa = @id;
                        DELETE FROM dbo.InventarioLicenciasLog WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Tickets SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Calculadora SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_TicketsEmail SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_TicketsAdjuntos SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_PreciosPorcentajeDolar SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_TicketsBitacora SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.ECRMP_Videos SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        UPDATE dbo.InvLikActivaciones SET IdEmpresa = NULL WHERE TRY_CAST(IdEmpresa AS INT) = @id;
                        UPDATE dbo.approachlote SET IdEmpresa = NULL WHERE TRY_CAST(IdEmpresa AS INT) = @id;
                        UPDATE dbo.ECRMP_SAVLicencias SET IdEmpresa = NULL WHERE IdEmpresa = @id;
                        DELETE FROM dbo.ECRMP_Empresas WHERE IdEmpresa = @id;", new { id = idEmpresa }, tx);
        }
    }
}
