/*
 * The daily hour at which ActualizadorEmpresasService runs its pass (hours after midnight, local
 * time). Written from its caller; the value is the quiet hour of its own example.
 */
namespace EnlaceComercialPro.Services.Maestra;

public sealed partial class ActualizadorEmpresasService
{
    private const int Horas = 3;
}
