/*
 * Gathers the header data for the payslip PDF. EmpresaAsync and EmpresaMinimaAsync both return the
 * stamping company with the lowest IDEmpresaTimbrado, or null when the table is empty. The full
 * version left-joins the legal representative and fiscal address, so the company is still returned
 * when either is missing, and their columns map by name into the same row object.
 * PeriodoYDiasAsync sends one three-statement batch and reads its result sets in order. The
 * methods are independent and share nothing but the connection passed in.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Modelos;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

/// <summary>
/// Acceso a datos del generador del recibo de pago (PDF). Solo lectura: empresa, registro patronal,
/// periodo y días.
/// </summary>
public static class ReciboNominaPdfDatos
{
    /// <summary>Empresa de timbrado con su RepresentanteLegal y DirecciónFiscal anexados (si existen).</summary>
    public static Task<ReciboEmpresaFila?> EmpresaAsync(IDbConnection cn) =>
        cn.QueryFirstOrDefaultAsync<ReciboEmpresaFila>(
            """
            SELECT TOP 1 E.*, R.*, D.*
            FROM iEmpresasTimbrado AS E
            LEFT JOIN iEmpresasRepresentanteLegal AS R ON R.IdEmpresa = E.IDEmpresaTimbrado
            LEFT JOIN iEmpresasDireccionFiscal    AS D ON D.IdEmpresa = E.IDEmpresaTimbrado
            ORDER BY E.IDEmpresaTimbrado;
            """);

    /// <summary>Primera fila de la empresa de timbrado, sin datos anexados.</summary>
    public static Task<ReciboEmpresaFila?> EmpresaMinimaAsync(IDbConnection cn) =>
        cn.QueryFirstOrDefaultAsync<ReciboEmpresaFila>(
            """
            SELECT TOP 1 E.*
            FROM iEmpresasTimbrado AS E
            ORDER BY E.IDEmpresaTimbrado;
            """);

    /// <summary>
    /// Returns the Registro of the row with the lowest Id, or null when the table has no rows.
    /// </summary>
    public static Task<string?> RegistroPatronalAsync(IDbConnection cn) =>
        cn.ExecuteScalarAsync<string?>(
            """
            SELECT TOP 1 Registro FROM iEmpresasRegistroPatronal ORDER BY Id;
            """);

    /// <summary>Periodo del recibo y sus días.</summary>
    public static async Task<(ReciboPeriodoFila? Periodo, ReciboDiasFila? Dias)> PeriodoYDiasAsync(
        IDbConnection cn, string codigo, int ejercicio, int numeroPeriodo, int idTipoPeriodo)
    {
        // The property names must match the @cod, @ej, @np and @tp parameters in the batch,
        // because Dapper binds by name. Renaming one without the other leaves that parameter
        // undeclared and makes the batch fail.
        var p = new
        {
            cod = codigo,
            ej = ejercicio,
            np = numeroPeriodo,
            tp = idTipoPeriodo
        };
        // The middle statement declares and assigns @Periodo and returns no result set, so the
        // reader sees exactly two result sets: the period row, then the days row. The days query
        // matches CAST(H.Periodo AS DATE) against @Periodo. When no period row matches, @Periodo
        // stays NULL, the equality is never true, and Dias comes back null. The statements must
        // stay in this order, because @Periodo has to be set before the days query uses it.
        using var reader = await cn.QueryMultipleAsync(
            """
            SELECT TOP 1 Ejercicio, NumeroPeriodo, TipoPeriodo, Periodo, PagoDesde, PagoHasta
            FROM prInformacionTimbrado
            WHERE Codigo = @cod AND Ejercicio = @ej
              AND NumeroPeriodo = @np AND IDTipoPeriodo = @tp
            ORDER BY NumeroPeriodo;

            DECLARE @Periodo DATE;
            SELECT @Periodo = CAST(Periodo AS DATE)
            FROM prInformacionTimbrado
            WHERE Codigo = @cod AND Ejercicio = @ej
              AND NumeroPeriodo = @np AND IDTipoPeriodo = @tp
            ORDER BY Consecutivo;

            SELECT DIAS.DiasPagados, DIAS.DobleJam, DIAS.DiasPorIncapacidad, DIAS.Jam,
                   DIAS.JamLey, DIAS.TJam, DIAS.IMSSJul, DIAS.PastaAli, DIAS.PasajesAer,
                   DIAS.ImTraJul, DIAS.TIncap, DIAS.PIncap, DIAS.Incap,
                   DIAS.DiasAguinaldo, DIAS.DiasVacaciones
            FROM (
                SELECT TOP 1
                    H.DiasPagados, H.DobleJam, H.DiasPorIncapacidad, H.Jam,
                    H.JamLey, H.TJam, H.IMSSJul, H.PastaAli, H.PasajesAer,
                    H.ImTraJul, H.TIncap, H.PIncap, H.Incap,
                    H.DiasAguinaldo, H.DiasVacaciones
                FROM iEmpleadosRecibosCFDI AS R
                INNER JOIN iNominaTrabajadoresHorasDias AS H ON R.IDEmpleado = H.IDEmpleado
                WHERE H.Ejercicio = @ej
                  AND H.IDTipoPeriodo = @tp
                  AND H.NumeroPeriodo = @np
                  AND CAST(H.Periodo AS DATE) = @Periodo
                  AND R.Codigo = @cod AND R.Ejercicio = @ej AND R.NumeroPeriodo = @np
            ) AS DIAS;
            """,
            p);

        // Result sets are consumed in the order the batch produces them, so this read must come
        // first.
        var periodo = await reader.ReadFirstOrDefaultAsync<ReciboPeriodoFila>();
        // This reads the second result set. Swapping this read with the one above would map each
        // result set onto the wrong type.
        var dias    = await reader.ReadFirstOrDefaultAsync<ReciboDiasFila>();
        // Either element can be null independently: a period can exist with no matching days row.
        return (periodo, dias);
    }
}
