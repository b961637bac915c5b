/*
 * Reports whether the personnel, disability and calendar tables are present, returning true only
 * when all three names are found.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class SincroniaDatos
{
    public static async Task<bool> TablasAsync(IDbConnection db)
    {
        return await db.ExecuteScalarAsync<int>(@"
            SELECT COUNT(*) 
            FROM INFORMATION_SCHEMA.TABLES 
            WHERE TABLE_NAME IN ('Personal','Incapacidades','Calendario')") == 3;
    }
}
