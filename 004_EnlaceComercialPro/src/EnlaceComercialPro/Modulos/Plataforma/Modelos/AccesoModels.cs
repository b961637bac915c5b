/*
 * Plain value sets that callers branch on: the step a sign-in ends in, the form an OAuth response
 * takes, and the outcome of starting an encrypted-backup restore test.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    // ==================== LOGIN ====================

    public enum PasoLogin
    {
        /// <summary>Usuario o clave incorrectos.</summary>
        Error,
        /// <summary>Usuario bloqueado temporalmente por intentos fallidos.</summary>
        ErrorConTiempo,
        /// <summary>Debe cambiar la contraseña (temporal o expirada).</summary>
        CambiarClave,
        /// <summary>2FA activado porque el rol lo exige pero aún no lo tiene configurado.</summary>
        Enrolar2FA,
        /// <summary>2FA activado y ya configurado: pedir código TOTP.</summary>
        Reto2FA,
        /// <summary>Login completado exitosamente, sesión establecida.</summary>
        Completo
    }

    /// <summary>
    /// Members take implicit integers 0 to 3 in declaration order, so inserting a member before Mal
    /// or Redirigir changes their numeric values wherever those are stored or compared.
    /// </summary>
    public enum TipoRespuestaOAuth
    {
        /// <summary>Texto plano para el ChatGPT app o como fallback.</summary>
        Texto,
        /// <summary>HTML con formularios y estilos amigables.</summary>
        Html,
        Mal,
        Redirigir
    }

    /// <summary>Resultado de iniciar una prueba de restauración de respaldo encriptado.</summary>
    public enum InicioPruebaRestauracion { Iniciada, RutaInvalida, NoExiste, EnCurso }
}
