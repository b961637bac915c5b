/*
 * Carries a user operation's outcome: success flag, message, status code (default 200) and
 * worker-path flag.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

/// <summary>Resultado de la capa de usuarios → <c>{ Ok, Mensaje }</c>.
/// <c>Trabajador = true</c> cuando la cuenta solo admite la vía del trabajador.</summary>
public sealed record ResultadoUsuarios(bool Ok, string Mensaje, int Codigo = 200, bool Trabajador = false)
{
    /// <summary>
    /// Errors keep code 200 unless given another, so by default Ok, not the code, signals failure.
    /// </summary>
    public static ResultadoUsuarios Error(string m, int codigo = 200) => new(false, m, codigo);

    /// <summary>Cuenta que se acepta por la vía del trabajador.</summary>
    public static ResultadoUsuarios DeTrabajador() => new(false, "", 202, Trabajador: true);

    public static ResultadoUsuarios TrabajadorNomina() => DeTrabajador();
}
