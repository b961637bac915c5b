/*
 * The reads MotorPrenomina.Ejecucion.CargarDatosPrenominaAsync (MotorPrenomina.CargaPrenomina.cs) calls on
 * PrenominaDatos, written from those calls: the UMA count check, the Sunday-premium and year-end
 * bonus concepts with their factors and catalogues, the bonus days, the error-level setting, the
 * absence characterization, the absence columns and the validity records. Their statements are
 * not in the source (PrenominaSql); the values go as parameters. The subsidy table by date is
 * not in the source either: it answers an empty table.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos
{
    public static partial class PrenominaDatos
    {
        /// <summary>(N, U): registros con la UMA alterna y total, para decidir si se adopta.</summary>
        public static Task<(int N, int U)> CharAsync(IDbConnection db, decimal umas) =>
            db.QueryFirstOrDefaultAsync<(int N, int U)>(PrenominaSql.ConteoUmas, new { umas });

        /// <summary>Concepto de la prima dominical (0) o del aguinaldo (1) del tipo de nómina.</summary>
        public static Task<int?> ConceptoAsync(IDbConnection db, int tipoNomina, int cual) =>
            db.QueryFirstOrDefaultAsync<int?>(PrenominaSql.Concepto, new { tipoNomina, cual });

        public static Task<IEnumerable<(int Clave, decimal Factor)>> UmasAsync(IDbConnection db, int concepto, int cual) =>
            db.QueryAsync<(int Clave, decimal Factor)>(PrenominaSql.Factores, new { concepto, cual });

        /// <summary>Catálogo (código, clave): 0 jornadas, 1 y 2 los del aguinaldo.</summary>
        public static Task<IEnumerable<(string Codigo, int Clave)>> CatalogoAsync(IDbConnection db, int cual) =>
            db.QueryAsync<(string Codigo, int Clave)>(PrenominaSql.Catalogo, new { cual });

        /// <summary>Tabla del subsidio para el empleo vigente en la fecha: no está en el código fuente.</summary>
        public static IReadOnlyList<(decimal Limite, decimal Subsidio)> TablaSubsidio(DateTime fecha) => [];

        /// <summary>Subsidio por renglón de la tabla, mensual o anualizado.</summary>
        public static IReadOnlyList<(decimal Limite, decimal Subsidio)> CrearSubsidio(IReadOnlyList<(decimal Limite, decimal Subsidio)> tabla, bool anual) =>
            anual ? tabla.Select(r => (r.Limite * 12m, r.Subsidio * 12m)).ToList() : tabla;

        public static Task<decimal?> AguinaldoDiasAsync(IDbConnection db) =>
            db.QueryFirstOrDefaultAsync<decimal?>(PrenominaSql.AguinaldoDias);

        public static Task<string> PError(IDbConnection db, int clave) =>
            db.QueryFirstOrDefaultAsync<string>(PrenominaSql.Parametro, new { clave })!;

        /// <summary>Caracterización: (grupo, columna, concepto).</summary>
        public static Task<IEnumerable<(string Valor, int Columna, int IdConcepto)>> CaractAsync(IDbConnection db, int cual) =>
            db.QueryAsync<(string Valor, int Columna, int IdConcepto)>(PrenominaSql.Caracterizacion, new { cual });

        public static Task<IEnumerable<int>> CsCsV(IDbConnection db) => db.QueryAsync<int>(PrenominaSql.ColumnasAusencia);

        public static Task<int?> BitB(IDbConnection db, int bit) => db.QueryFirstOrDefaultAsync<int?>(PrenominaSql.Bandera, new { bit });

        /// <summary>Vigencias (Vigencid, CFormat, FailaDis, CInciInt, CInci) del grupo.</summary>
        public static Task<IEnumerable<dynamic>> VigPerAsync(IDbConnection db, int grupo) => db.QueryAsync(PrenominaSql.Vigencias, new { grupo });
    }

    /// <summary>Compile-only stand-in: the statements of these reads are not in the source; each answers "".</summary>
    internal static class PrenominaSql
    {
        internal static string ConteoUmas => "";
        internal static string Concepto => "";
        internal static string Factores => "";
        internal static string Catalogo => "";
        internal static string AguinaldoDias => "";
        internal static string Parametro => "";
        internal static string Caracterizacion => "";
        internal static string ColumnasAusencia => "";
        internal static string Bandera => "";
        internal static string Vigencias => "";
    }
}
