/*
 * A row of the licence movement log (dbo.LICENCIA_MOVIMIENTO) as LicenciasAvanzadoService lists it;
 * written from the columns its inserts fill, which Dapper maps by name.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class LicenciaMovimientoDto
{
    public int ID { get; set; }
    public int ID_LICENCIA { get; set; }
    public DateTime FECHA { get; set; }
    public string? TIPO { get; set; }
    public string? ESTATUS_ANTERIOR { get; set; }
    public string? ESTATUS_NUEVO { get; set; }
    public int? MESES { get; set; }
    public DateTime? FECHA_VENC_ANTERIOR { get; set; }
    public DateTime? FECHA_VENC_NUEVA { get; set; }
    public int? ID_EMPRESA_ORIGEN { get; set; }
    public int? ID_EMPRESA_DESTINO { get; set; }
    public string? ARCHIVO { get; set; }
    public string? NOTAS { get; set; }
    public string? USUARIO { get; set; }
}
