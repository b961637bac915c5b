/*
 * Carries the few account fields the mobile sign-in reads, as a plain settable class with no logic
 * of its own; checks on the active flag and lockout are left to the code that reads it.
 */
using System;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    /// <summary>
    /// Registro liviano de v_master_cuentas_usuario para el login de la app Movil.
    /// Expone solo lo que necesita el flujo de autenticacion.
    /// </summary>
    public sealed class CuentaLoginMovil
    {
        public int IdUsuario { get; set; }

        /// <summary>Hash de la clave (mismo formato que responde v_master_cuentas_usuario).</summary>
        public string? Password { get; set; }

        public bool Activo { get; set; }

        /// <summary>
        /// Null means no lock end time is set; the class applies no time zone rule, so comparisons
        /// depend on how the value is filled.
        /// </summary>
        public DateTime? BloqueadoHasta { get; set; }

        /// <summary>True cuando el admin reseteo la clave y debe forzar cambio antes de operar (modulo Clave Temporal).</summary>
        public bool MustChange { get; set; }

        /// <summary>True cuando el usuario ya tiene un doble factor TOTP (Google Authenticator) activo.</summary>
        public bool Totp { get; set; }
    }
}
