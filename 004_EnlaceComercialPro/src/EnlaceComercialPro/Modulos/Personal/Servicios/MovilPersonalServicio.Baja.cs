/*
 * Written from its caller (MovilPersonalController.Baja): the reason for a leave, as the HR mobile
 * rules read it (ReglasMovilPersonal.Causa: trimmed, empty when none).
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public sealed partial class MovilPersonalServicio
{
    public static string NormalizarMotivoBaja(string? motivo) => (motivo ?? "").Trim();
}
