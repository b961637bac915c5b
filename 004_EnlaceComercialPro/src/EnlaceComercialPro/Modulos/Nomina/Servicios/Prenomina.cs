/*
 * Prenomina, called by MotorPrenomina.NominaSetManualAsync, written from that call: sets by hand
 * the amount and taxed part of one concept of one employee in a period's nomina.CalcDet, inside
 * the caller's transaction (the row is replaced when it exists).
 */
using System.Data;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class Prenomina
{
    internal static async Task AplicarImporteAsync(SqlConnection db, SqlTransaction tx, int per, int emp, int idc, decimal imp, decimal grav)
    {
        await using var cmd = NominaScripts.Cmd(db, @"
UPDATE nomina.CalcDet SET Importe = @I, Gravado = @G WHERE IdPeriodo = @P AND IdEmpleado = @E AND IdConcepto = @C;
IF @@ROWCOUNT = 0
    INSERT INTO nomina.CalcDet (IdPeriodo, IdEmpleado, IdConcepto, Importe, Gravado) VALUES (@P, @E, @C, @I, @G);", tx);
        cmd.Parameters.Add("@P", SqlDbType.Int).Value = per;
        cmd.Parameters.Add("@E", SqlDbType.Int).Value = emp;
        cmd.Parameters.Add("@C", SqlDbType.Int).Value = idc;
        cmd.Parameters.Add("@I", SqlDbType.Money).Value = imp;
        cmd.Parameters.Add("@G", SqlDbType.Money).Value = grav;
        await cmd.ExecuteNonQueryAsync();
    }
}
