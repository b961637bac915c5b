/*
 * Mutable holder for one requisition line; every property reads and writes its backing field with
 * no checks or conversions.
 */
namespace EnlaceComercialPro.Modulos.Compras.Modelos;

/// <summary>Una linea de la requisicion</summary>
public sealed class ReqLin
{
    private int rid;
    public int Rid { get => rid; set => rid = value; }
    private int iid;
    public int Iid { get => iid; set => iid = value; }
    /// <summary>
    /// Nombre and Up start as empty strings, so a new line never holds null there unless null is
    /// assigned.
    /// </summary>
    private string nombre = "";
    public string Nombre { get => nombre; set => nombre = value; }
    private string up = "";
    public string Up { get => up; set => up = value; }
    /// <summary>
    /// The numeric fields are nullable, so an unset quantity or amount stays null and is distinct
    /// from zero.
    /// </summary>
    private decimal? cant;
    public decimal? Cant { get => cant; set => cant = value; }
    private int? pid;
    public int? Pid { get => pid; set => pid = value; }
    /// <summary>
    /// ProvId and ProvNom are set independently, and nothing here keeps them consistent.
    /// </summary>
    private int? provId;
    public int? ProvId { get => provId; set => provId = value; }
    private string? provNom;
    public string? ProvNom { get => provNom; set => provNom = value; }
    private string? criterio;
    public string? Criterio { get => criterio; set => criterio = value; }
    private decimal? cc;
    public decimal? Cc { get => cc; set => cc = value; }
    private decimal? bruta;
    public decimal? Bruta { get => bruta; set => bruta = value; }
    private decimal? exist;
    public decimal? Exist { get => exist; set => exist = value; }
    private decimal? precio;
    public decimal? Precio { get => precio; set => precio = value; }
    private decimal? iva;
    public decimal? Iva { get => iva; set => iva = value; }
    private decimal? costo;
    public decimal? Costo { get => costo; set => costo = value; }
    private string? motivo;
    public string? Motivo { get => motivo; set => motivo = value; }
}
