/*
 * Previews the stock change a physical count would cause and cancels a branch's active count. The
 * preview runs three queries in the caller's transaction: counted lines, system stock summed per
 * product for the depot, and product cost data. It then walks the counted lines in code order,
 * pricing each difference, adding it to entry or exit totals, and comparing the total against a
 * loaded threshold. Cancellation opens its own connection and finds the branch's active header. In
 * one transaction it then takes a named lock, detaches and clears the linked records, and writes
 * an audit row and event rows; any exception rolls all of it back.
 */
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    public partial class InventoryRepository : IInventoryRepository
    {
        /// <summary>
        /// Creates the folio number only when the existence check returns false; both calls use the
        /// caller's connection and transaction.
        /// </summary>
        private static async Task AsegurarNumeroFolioFiscalESync(SqlConnection db, IDbTransaction tran)
        {
            var existe = await ExisteNumeroFolioFiscalESyncAsync(db, tran);

            if (existe == false)
            {
                await CrearNumeroFolioFiscalESyncAsync(db, tran);
            }
        }

        public async Task<PreviewAjusteInventario> ObtenerPreviewAjusteDesdeTomaAsync(
            SqlConnection db,
            int tomaId,
            int depotId,
            IDbTransaction tran)
        {
            // One item is produced per row here, so a product counted on two rows yields two
            // preview items.
            var conteos = (await db.QueryAsync<TomaConteoRow>(
                @"SELECT ProductID AS ProductID,
       Code AS Codigo,
       Nombre AS Nombre,
       Qty AS Contado
FROM dbo.OKCIT
WHERE OKCITID = @tomaId;", new { tomaId }, tran)).ToList();

            // GROUP BY makes ProductID unique, so the dictionary build cannot collide; products
            // with no stock rows in the depot are absent and later read as 0.
            var sistema = (await db.QueryAsync<TomaSistemaRow>(
                @"SELECT ROW_NUMBER() OVER (ORDER BY v.ProductID) AS LineaTabla,
       v.ProductID AS ProductID,
       SUM(CAST(v.Qty AS DECIMAL(18,4))) AS Qty
FROM dbo.dvExistency v
WHERE v.DepotID = @depotId
  AND v.ProductID IN (SELECT ProductID FROM dbo.OKCIT WHERE OKCITID = @tomaId)
GROUP BY v.ProductID
OPTION (MAXRECURSION 0);",
                new { depotId, tomaId }, tran)).ToDictionary(r => r.ProductID, r => r.Qty);

            // Products that are inactive or have no ProductDepot row for the depot are missing
            // here, so their lines keep a unit cost of 0 and stay marked as estimated.
            var maestros = (await db.QueryAsync<TomaProductoMaestrosRow>(
                @"SELECT p.ProductID AS ProductID,
       p.Code AS Codigo,
       p.Nombre AS Nombre,
       pe.OwnPrice AS ValorCat,
       pe.CostPrice AS CostPrice,
       ct.CostoProm AS CostoProm,
       cp.Precio AS ListaPrecio
FROM dbo.Product p
INNER JOIN dbo.ProductDepot pe
    ON pe.ProductID = p.ProductID
   AND pe.DepotID = @depotId
LEFT JOIN dbo.dvCostoSoft ct
    ON ct.ProductID = p.ProductID
   AND ct.ProductDepotID = pe.ProductDepotID
LEFT JOIN dbo.dvListPricesC cp
    ON cp.ProductID = p.ProductID
   AND cp.PCCIT = 1
WHERE p.ProductID IN (SELECT ProductID FROM dbo.OKCIT WHERE OKCITID = @tomaId)
  AND ISNULL(p.Activo, 1) = 1;",
                new { depotId, tomaId }, tran)).ToDictionary(r => r.ProductID);

            var preview = new PreviewAjusteInventario
            {
                DocumentId = tomaId,
                DepotId = depotId,
                Umbral = await LoadAjusteUmbralAsync(db, tran)
            };

            // Ordering by code, ignoring case, makes the item order independent of the order the
            // first query returns rows in.
            foreach (var c in conteos.OrderBy(c => c.Codigo, StringComparer.OrdinalIgnoreCase))
            {
                var existencia = sistema.TryGetValue(c.ProductID, out var sis) ? sis : 0m;
                var diferencia = decimal.Round(c.Contado - existencia, 6, MidpointRounding.ToEven);

                // Residues below one millionth are forced to zero, so such a line counts as
                // neither an entry nor an exit.
                if (Math.Abs(diferencia) < 0.000001m)
                {
                    diferencia = 0m;
                }

                var costoEstimado = true;
                var costoUnit = 0m;
                if (maestros.TryGetValue(c.ProductID, out var r))
                {
                    // Average cost is used only when it is present and positive; otherwise
                    // CostPrice is taken and the line stays estimated.
                    if (r.CostoProm.HasValue && r.CostoProm.Value > 0m)
                    {
                        costoUnit = r.CostoProm.Value;
                        costoEstimado = false;
                    }
                    else
                    {
                        costoUnit = r.CostPrice;
                    }
                }

                costoUnit = decimal.Round(costoUnit, 6, MidpointRounding.ToEven);

                var item = new PreviewAjusteItem
                {
                    ProductId = c.ProductID,
                    Codigo = c.Codigo,
                    Nombre = c.Nombre,
                    Contado = c.Contado,
                    Sistema = existencia,
                    Diferencia = diferencia,
                    CostoUnit = costoUnit,
                    Valor = decimal.Round(diferencia * costoUnit, 2, MidpointRounding.ToEven),
                    CostoEstimado = costoEstimado
                };

                preview.Items.Add(item);

                if (diferencia > 0m)
                {
                    preview.TotalEntradasQty += diferencia;
                    preview.ValorEntradas += item.Valor;
                }
                else if (diferencia < 0m)
                {
                    // Exits are added as positive magnitudes, so ValorSalidas stays non-negative
                    // and can be summed with entries below.
                    preview.TotalSalidasQty += -diferencia;
                    preview.ValorSalidas += -item.Valor;
                }

                // The header flag is raised only when an estimated cost actually moves stock;
                // zero-difference lines never set it.
                if (costoEstimado && diferencia != 0m)
                {
                    preview.CostoEstimado = true;
                }
            }

            preview.ValorNeto = preview.ValorEntradas - preview.ValorSalidas;
            preview.ValorAbsoluto = preview.ValorEntradas + preview.ValorSalidas;
            // Example: entries 100.00 and exits 30.50 give net 69.50 and absolute 130.50;
            // authorisation is needed only when the absolute value is strictly above Umbral, so an
            // equal value passes.
            preview.RequiereAutorizacion = preview.ValorAbsoluto > preview.Umbral;

            return preview;
        }

        public async Task<ResultadoCancelarToma> CancelarTomaAsync(int sucursalId, string usuario, string? motivo)
        {
            await EnsureReadyAsync();
            using var db = new SqlConnection(_connIBC);
            await db.OpenAsync();

            // Runs outside any transaction; when no active header is linked to an nmActivos row,
            // nothing is written and an empty result is returned.
            var recurrenteId = await db.QueryFirstOrDefaultAsync<int?>(
                @"SELECT r.RecurrenteID
FROM dbo.RecurrenteCITHeader r
INNER JOIN dbo.nmActivos n
  ON n.OKTomaInventarioID = r.RecurrenteID
WHERE r.SucursalID = @sucursalId
  AND ISNULL(r.Activo, 0) = 1;",
                new { sucursalId });

            if (recurrenteId is null)
            {
                return new ResultadoCancelarToma();
            }

            using var tran = db.BeginTransaction();

            try
            {
                // The lock is keyed by the header id and taken before any change; a negative
                // result aborts with a business exception and the rollback below.
                if (await AdquirirBloqueoAsync(db, tran, NombreBloqueoToma(recurrenteId.Value), TimeoutBloqueoMs) < 0)
                {
                    throw new InventarioNegocioException(
                        "No se puede cancelar la toma porque falta la tabla requerida TeldarelMaster.dbo.nmActivos.",
                        false,
                        null,
                        null);
                }

                var activos = (await db.QueryAsync<int>(
                    @"SELECT a.OKActivoID
FROM dbo.nmActivos a
WHERE a.OKTomaInventarioID = @DepotID;",
                    new { DepotID = recurrenteId.Value }, tran)).ToList();

                var descartadas = 0;
                // Both statements are skipped when no records are linked to the header.
                if (activos.Count > 0)
                {
                    descartadas = await db.ExecuteAsync(
                        @"DELETE FROM dbo.nmActivosDetalle
WHERE OKActivoID IN @tomas;",
                        new { tomas = activos }, tran);

                    // Clearing the link removes every row that the lookup at the top joins on, so
                    // a repeated call for this branch finds no header and returns an empty result.
                    await db.ExecuteAsync(
                        @"UPDATE dbo.nmActivos
SET OKTomaInventarioID = NULL
WHERE OKActivoID IN @tomas;",
                        new { tomas = activos }, tran);
                }

                var recurrenteNombre = await db.ExecuteScalarAsync<string>(
                    @"SELECT Nombre FROM dbo.RecurrenteCITHeader WHERE RecurrenteID = @depotId;",
                    new { depotId = recurrenteId.Value }, tran) ?? recurrenteId.Value.ToString();

                await RegistrarAuditoriaSeguraAsync(
                    db,
                    tran,
                    usuario,
                    "inventarios_docs.CANCEL_TOMA",
                    $"Nombre={recurrenteNombre}; Activos={string.Join(',', activos)}; Descartadas={descartadas}; Motivo={Limpiar(motivo, MaxLongitudMotivo)}");

                // DefaultIfEmpty(0) guarantees at least one event; with no linked records it is
                // written with id 0 and null in the following argument.
                foreach (var activoId in activos.DefaultIfEmpty(0))
                {
                    await RegistrarEventoAsync(
                        db,
                        tran,
                        "inventarios_docs",
                        usuario,
                        recurrenteId.Value,
                        activoId,
                        activoId > 0 ? activoId : null,
                        null,
                        null,
                        descartadas,
                        motivo,
                        null);
                }

                // Commits only after the deletes, detaching, audit and events have all succeeded.
                tran.Commit();

                return new ResultadoCancelarToma
                {
                    TomasCanceladas = activos.Count,
                    PartidasDescartadas = descartadas
                };
            }
            catch
            {
                // Any failure, including a failed lock, undoes every statement in the transaction
                // before the exception is rethrown.
                tran.Rollback();
                throw;
            }
        }
    }
}
