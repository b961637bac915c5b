/*
 * The kinds of result Soporte's search returns, as Crm's global search groups them; written from that
 * caller. The values are the kind names (the SQL that sets them is in the hidden string table).
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Busqueda;

public static class RevSoporteCrudFilters
{
    public static class Tipos
    {
        public const string DocAdjunto = "DocAdjunto";
        public const string Caso = "Caso";
        public const string Sistema = "Sistema";
    }
}
