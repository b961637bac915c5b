/*
 * Written from its caller (MovimientosImssController.Guardar.cs, the capture of a movement): the employer
 * registration, guía and UMF a new movement takes are the ones the module's settings already hold
 * (INT_CONFIG, read by MovimientosImssService.ConfigAsync).
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class DispmagFormato
{
    public static Task<(string Rp, string Guia, string Umf)> SiguienteNumerosAsync(SqlConnection db) =>
        MovimientosImssService.ConfigAsync(db);
}
