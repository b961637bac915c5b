/*
 * The company centre as OpinionSatAutoService reads it, written from that caller: Carga gives the
 * live CentroEmpresas (null before the host made one), and EmpresaOperativa tells whether an
 * accounting database may be worked on (not marked Inactive in the catalogue).
 */
using EnlaceComercialPro.Services.Maestra;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class CentroEmpresasCarga
{
    extension(CentroEmpresas)
    {
        public static CentroEmpresas? Carga() => CentroEmpresas.Instancia;

        public static bool EmpresaOperativa(string db)
            => CentroEmpresas.Instancia is not { } centro || !centro.EsInactiva(CentroEmpresas.Contabilidad, db);
    }
}
