/*
 * Table names the supplier queries splice into their SQL. Written from its callers: the metadata
 * table joined as m on BusinessEntityId and read for OfficialNumber is the one the program's other
 * queries name for that (orgBusinessEntityMainInfo).
 */
namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static class TablasDatos
{
    public const string Metadatos = "orgBusinessEntityMainInfo";
}
