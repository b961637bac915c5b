/*
 * Piece of CartaPorteCatalogosSat written from its callers. The section, element, attribute,
 * catalogue and group names and the message texts of the SAT validation are not in the source:
 * they are compile-only and answer "", so the validation runs but its error objects carry empty
 * labels and the grouped catalogue checks (currency, hazardous material, packaging, weight unit,
 * permit, trailer subtype, figure) find no group. The loaders and the catalogue reads join the
 * module's existing classes.
 */
using EnlaceComercialPro.Modulos.Tms.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public static partial class CartaPorteCatalogosSat
{
    private const string OrigenValidacion = "", CampoTipoFigura = "";
    private const string PrefijoFilaMercancia = "", PrefijoRemolque = "", SufijoDomicilio = "";
    private const string SecMercancias = "", SecUnidadPeso = "", SecAutotransporte = "", SecFigura = "", SecUbicaciones = "";
    private const string ElemUnidadPeso = "", ElemAutotransporte = "", ElemFigura = "", ElemUbicacion = "", ElemDomFigura = "";
    private const string AttrBienes = "", AttrUnidad = "", AttrMoneda = "", AttrMaterialP = "", AttrEmbalaje = "",
        AttrUnidadPeso = "", AttrConfig = "", AttrPerm = "", AttrSubTipoRem = "", AttrTipoFigura = "", AttrCp = "",
        AttrEstado = "", AttrMunicipio = "", AttrColonia = "", AttrRfc = "", AttrRfcFigura = "";
    private const string CatMoneda = "", CatMaterialPeligroso = "", CatEmbalaje = "", CatUnidadPeso = "", CatConfig = "",
        CatPerm = "", CatSubTipoRem = "", CatFigura = "";
    private const string GrupoMoneda = "", GrupoMaterialPeligroso = "", GrupoEmbalaje = "", GrupoUnidadPeso = "",
        GrupoPerm = "", GrupoSubTipoRem = "", GrupoFigura = "";
    private const string TxtValor = "", TxtNoEnCatalogo = "", TxtFinCatalogo = "", TxtMayusculasCatalogo = "",
        TxtBienesNoExiste = "", TxtBienesNoExisteFin = "", TxtNoCartaPorte = "", TxtUnidadNoExiste = "",
        TxtUnidadNoExisteFin = "", TxtUnidadMayusculas = "", TxtUnidadMayusculasFin = "", TxtCpNoExiste = "",
        TxtCpNoExisteFin = "", TxtEstado = "", TxtDelCp = "", TxtOpciones = "", TxtCierre = "", TxtMunicipio = "",
        TxtColonia = "", TxtDelCpColonia = "", TxtOpcionesColonia = "", TxtMas = "", TxtRfcInvalido = "",
        TxtRfcSinMensaje = "";

    /// <summary>Entrada del documento guardado, o null si no tiene Carta Porte.</summary>
    public static Task<Entrada?> CargarEntradaAsync(SqlConnection db, long documentId) => DesdeBdAsync(db, documentId);

    /// <summary>Cotejo de los domicilios y RFC de la entrada (sólo trae ubicaciones).</summary>
    public static Task<List<object>> ValidarUbicacionesAsync(SqlConnection db, Entrada e) => ValidarAsync(db, e);

    /// <summary>Cotejo de configuración vehicular, permiso SCT y subtipos de remolque de la entrada.</summary>
    public static Task<List<object>> SubTiposRemolqueAsync(SqlConnection db, Entrada e) => ValidarAsync(db, e);

    /// <summary>Catálogo de remolques.</summary>
    public static async Task<List<object>> TraslFletesRemAsync(SqlConnection db)
        => (await Dapper.SqlMapper.QueryAsync(db, CartaPorteSql.Remolques)).Cast<object>().ToList();

    /// <summary>XML del autotransporte con el peso bruto recalculado; vacío si la unidad no existe.</summary>
    public static async Task<string> RecalcularPesoBrutoAsync(SqlConnection db, long id)
        => await Dapper.SqlMapper.ExecuteScalarAsync<string?>(db, CartaPorteSql.PesoBruto, new { id }) ?? "";
}

/// <summary>Lecturas que pide CartaPorteCatalogosSat, sobre CartaPorteSatDatos.</summary>
internal static class CartaPorteSatSqlHelper
{
    internal static Task<EnlaceComercialPro.Modulos.Tms.Modelos.CpSatCabeceraGuardada> ObtenerCabeceraAsync(SqlConnection db, long documentId)
        => CartaPorteSatDatos.CabeceraAsync(db, documentId);
    internal static Task<IEnumerable<EnlaceComercialPro.Modulos.Tms.Modelos.CpSatUbicacionGuardada>> ObtenerUbicacionesPorTransporteAsync(SqlConnection db, long transportId)
        => CartaPorteSatDatos.UbicacionesAsync(db, transportId);
    internal static Task<List<EnlaceComercialPro.Modulos.Tms.Modelos.CpSatMercanciaGuardada>> ObtenerMercanciasAsync(SqlConnection db, long transportId)
        => CartaPorteSatDatos.MercanciasAsync(db, transportId);
    internal static Task<EnlaceComercialPro.Modulos.Tms.Modelos.CpSatAutotransporteGuardado> ObtenerAutotransporteAsync(SqlConnection db, long transportId)
        => CartaPorteSatDatos.AutotransporteAsync(db, transportId);
    internal static Task<EnlaceComercialPro.Modulos.Tms.Modelos.CpSatUbicacionGuardada> ObtenerFiguraTransporteAsync(SqlConnection db, long transportId)
        => CartaPorteSatDatos.FiguraAsync(db, transportId);
    internal static Task<List<EnlaceComercialPro.Modulos.Tms.Modelos.CpSatProducto>> BuscarProductosPorClavesAsync(SqlConnection db, List<long> claves)
        => CartaPorteSatDatos.ProductosAsync(db, claves);
    internal static Task<IEnumerable<string>> BuscarUnidadesPorClaveAsync(SqlConnection db, List<string> unidades)
        => CartaPorteSatDatos.UnidadesAsync(db, unidades);
    internal static Task<List<EnlaceComercialPro.Modulos.Tms.Modelos.CpSatCombo>> BuscarCombosAsync(SqlConnection db, string[] grupos, List<string> valores)
        => CartaPorteSatDatos.CombosAsync(db, grupos, valores);
    internal static Task<List<EnlaceComercialPro.Modulos.Tms.Modelos.CpSatCodigoPostal>> BuscarCodigosPostalesPorClavesAsync(SqlConnection db, List<string> cps)
        => CartaPorteSatDatos.CodigosPostalesAsync(db, cps);
}
