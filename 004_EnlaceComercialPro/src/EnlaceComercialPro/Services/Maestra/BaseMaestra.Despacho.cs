/*
 * TipoSqlDeFila is the name the dispatcher Despacho.TipoSqlDeColumna gives the column-type writer: it takes the twelve
 * columns of a sys.columns row as one flat tuple and forwards them, in the Columna shape, to TipoSql.
 */
namespace EnlaceComercialPro.Services.Maestra;

public static partial class BaseMaestra
{
    internal static string TipoSqlDeFila(System.ValueTuple<string, string, short, byte, byte, bool, bool, System.ValueTuple<object, object, string, string, string>> r)
        => TipoSql((r.Item1, r.Item2, r.Item3, r.Item4, r.Item5, r.Item6, r.Item7, (r.Item8, r.Item9, r.Item10, r.Item11, r.Item12)));
}
