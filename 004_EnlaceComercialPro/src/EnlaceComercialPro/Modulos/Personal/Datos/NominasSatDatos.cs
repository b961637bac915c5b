/*
 * Compile-only stand-in for NominasSatDatos, called by RecibosNominaDatos.SincronizarAsync to mark the
 * cached receipts that NominasSat also holds. Its statement is not in the source: MarcarOficiales marks
 * nothing and answers 0 (no row marked), so the sync goes on with the update and copy it writes itself.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

internal static class NominasSatDatos
{
    internal static Task<int> MarcarOficiales(IDbConnection db, IDbTransaction tx, string tabla, string columnaCurp, string columnaRfc)
        => Task.FromResult(0);
}
