/*
 * Phone helpers the attendance controller names, written from their callers: a mobile number in the
 * form messages are sent to is its last ten digits (AsistenciaTexto.Diez); fewer digits answer null.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class Telefonos
{
    public static string? NormalizarCelular(string? telefono) => AsistenciaTexto.Diez(telefono ?? "");

    /// <summary>El teléfono con solo sus últimos 4 dígitos a la vista; null si no hay.</summary>
    public static string? Ocultar(string? telefono) => NormalizarCelular(telefono) is string d ? "******" + d[^4..] : null;
}
