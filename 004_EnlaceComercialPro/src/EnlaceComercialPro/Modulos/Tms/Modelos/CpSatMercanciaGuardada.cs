/*
 * Holds the goods details saved for the waybill as five plain string properties, each backed by
 * its own private field.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class CpSatMercanciaGuardada
{
    /// <summary>
    /// The fields start as empty strings, so a new instance reads "" rather than null; the setters
    /// do not reject null.
    /// </summary>
    private string bienesTransp = "";
    private string claveUnidad = "";
    private string moneda = "";
    private string cveMaterialPeligroso = "";
    private string embalaje = "";

    public string BienesTransp { get => bienesTransp; set => bienesTransp = value; }
    public string ClaveUnidad { get => claveUnidad; set => claveUnidad = value; }
    public string Moneda { get => moneda; set => moneda = value; }
    public string CveMaterialPeligroso { get => cveMaterialPeligroso; set => cveMaterialPeligroso = value; }
    public string Embalaje { get => embalaje; set => embalaje = value; }
}
