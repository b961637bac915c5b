/*
 * Members of ComprasFlujoController that the CxpAntiguedad piece (GET cxp) calls and that stand in no piece. The
 * aging buckets are the ones TramoDe gives. The approved authorization state, the two module codes and
 * the labels of the weekly calendar, the document types and the error are not in the source (the
 * approved state is stripped in the ReenvioBridge piece as well): they are compile-only, answering ""/0.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static readonly string[] TramosCxp =
        [TramoDe(0), TramoDe(1), TramoDe(366), TramoDe(1097), TramoDe(3658)];

    private const string CxpEstadoAprobado = "";
    private const int ModComp = 0;
    private const int ModCp = 0;
    private const string TextoVencido = "";
    private const string TextoEstaSemana = "";
    private const string TextoDespues = "";
    private const string TextoFacturaProveedor = "";
    private const string TextoPagare = "";
    private const string TextoCompra = "";
    private const string TextoNoPuedeConsultar = "";
}

/// <summary>Conexión a la base legada de lectura de CxP (la misma cadena de la empresa); el llamador la abre.</summary>
internal static class MicrosipConnection
{
    internal static SqlConnection Connect(string cs) => new(cs);
}
