  /*
   * Holds the constants and helpers for mobile token sign-in, plus the user record it reads.
   * NuevoToken issues a prefixed random token that Hash reduces to lowercase SHA-256 hex.
   * UsuarioChofer and UsuarioEmpleado derive logins from a phone number, while EsAdmin and
   * EsInterno classify roles. MovilUsuarioInfo combines those checks with its status flags in
   * PuedeUsarApp to decide who may use the app.
   */
  namespace EnlaceComercialPro.Services.Movil;

  using System.Security.Claims;
  using System.Security.Cryptography;
  using System.Text;
  using System.Text.Encodings.Web;
  using Dapper;
  using Microsoft.AspNetCore.Authentication;
  using Microsoft.Extensions.Configuration;
  using Microsoft.Extensions.Options;
  using Microsoft.Data.SqlClient;
  using Microsoft.Extensions.Logging;
  using Microsoft.Extensions.Logging.Abstractions;

  /// <summary>Constantes y utilidades de autenticación móvil.</summary>
  public static class MovilAuthDefaults
  {
      public const string Scheme = "MovilToken";
      public const string ClaimDispositivo = "MovilDispositivoId";
      public const string PrefijoToken = "ecpm_";
      public const int DiasInactividad = 30;
      public const int MaxDispositivosPorUsuario = 3;
      // Chofer de la app móvil: rol y usuario dedicados. NO entran en
      // RolesInternos (esa lista abre TODOS los módulos web a quien la tenga).
      public const string RolChofer = "Chofer";
      public const string PrefijoUsuarioChofer = "chofer.";
      public const string ClaimChoferOperador = "MovilChoferOperadorId";
      // Empleado de la app móvil: rol y usuario dedicados. Mismo patrón
      // que el chofer — NO en RolesInternos (no abrir módulos web a quien lo tenga).
      public const string RolEmpleado = "Empleado";
      public const string PrefijoUsuarioEmpleado = "emp.";
      public const string ClaimEmpleadoExpediente = "MovilEmpleadoExpedienteId";
      public const string ClaimEmpleadoEmpresa = "MovilEmpleadoEmpresa";
      // Motivo de cierre de sesión que ve el usuario móvil en el login (Authenticate sin ticket).
      public const string ItemMotivoSesion = "MovilMotivoSesion";
      /// <summary>
      /// Shown for every revoked session, whatever reason was recorded for the revocation.
      /// </summary>
      public const string MsgSesionTerminada = "Tu sesión en la app terminó. Vuelve a iniciar sesión.";

      public static string UsuarioChofer(string telefono)
      {
          // Only digits count and the last ten are kept, so "+52 (55) 1234-5678" gives
          // "chofer.5512345678"; fewer than ten digits give an empty login.
          var d = new string((telefono ?? "").Where(char.IsDigit).ToArray());
          return d.Length >= 10 ? PrefijoUsuarioChofer + d[^10..] : "";
      }

      public static string UsuarioEmpleado(string telefono)
      {
          var d = new string((telefono ?? "").Where(char.IsDigit).ToArray());
          // Same rule as UsuarioChofer, with the "emp." prefix.
          return d.Length >= 10 ? PrefijoUsuarioEmpleado + d[^10..] : "";
      }

      /// <summary>Conexión a la base central (donde viven los Movil_*).</summary>
      public static string ConexionCentral(IConfiguration cfg)
          => cfg.GetConnectionString(ExpedienteCentralSql.ConfigKey) ?? "";

      public static string NuevoToken()
      {
          // 32 random bytes make 44 base64 characters, or 43 after trimming the single '=', so
          // every token is 48 characters long with its prefix.
          var b = RandomNumberGenerator.GetBytes(32);
          // Base64Url SIN padding y sin '-'/'_' (el lector de códigos de barra se traga el
          // guion como si fuera Enter, lo que rompía todos los tokens con U+002D del base64
          // estándar: chofer y empleado eran los más visibles).
          return PrefijoToken + Convert.ToBase64String(b).TrimEnd('=').Replace('+', 'A').Replace('/', 'B');
      }

      /// <summary>Hash SHA-256 en hex.</summary>
      public static string Hash(string token)
          => Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(token ?? ""))).ToLowerInvariant();

      /// <summary>
      /// Matched case-insensitively by EsAdmin; an admin role passes PuedeUsarApp even without
      /// Habilitado.
      /// </summary>
      public static readonly string[] RolesAdmin = { "Admin", "Administrador", "SuperAdmin" };

      /// <summary>
      /// A null role matches nothing.
      /// </summary>
      public static bool EsAdmin(string rol)
          => RolesAdmin.Any(r => string.Equals(r, rol, StringComparison.OrdinalIgnoreCase));

      /// <summary>Texto del motivo de cierre para el usuario móvil. null ⇒ login sin avisos (comportamiento normal).</summary>
      public static string? MensajeSesion(string? motivoRevocado, bool vencido)
      {
          // Revocation is checked before expiry, so a session that is both revoked and expired
          // shows the revoked text.
          if (!string.IsNullOrEmpty(motivoRevocado)) return MsgSesionTerminada;
          if (vencido) return "Tu sesión venció. Se cerrará en unos segundos…";
          return null;
      }

      /// <summary>Fallback cuando el perfil no marca si es interno o externo:
      /// roles que operan el sistema = internos; rol desconocido = externo.</summary>
      public static readonly string[] RolesInternos =
      {
          "Admin", "Administrador", "SuperAdmin",
          "Vendedor", "Validacion", "Master"
      };

      /// <summary>
      /// Admins are internal whatever the profile says. Otherwise an exact, case-sensitive
      /// "Interno" or "Exterior" in the profile decides, and only a blank or other value falls back
      /// to RolesInternos.
      /// </summary>
      public static bool EsInterno(string rol, string esInternoPerfil)
      {
          if (EsAdmin(rol)) return true;                            // admin siempre adentro
          if (esInternoPerfil == "Interno") return true;
          if (esInternoPerfil == "Exterior") return false;
          return RolesInternos.Any(r => string.Equals(r, rol, StringComparison.OrdinalIgnoreCase));
      }
  }

  /// <summary>Datos del usuario devueltos por Movil_Login (PascalCase: Dapper case-insensitivo).</summary>
  public sealed class MovilUsuarioInfo
  {
      public int IdUsuario { get; set; }
      public string Usuario { get; set; } = "";   // login
      public string Nombre { get; set; } = "";
      public string Rol { get; set; } = "";
      public string Permisos { get; set; } = "";
      public string EsInternoPerfil { get; set; } = "";
      public string ClienteId { get; set; } = "CLIENTE_ID";
      public string EmpresaNombre { get; set; } = "";
      public string EmpresaDefault { get; set; } = "";
      public List<string> Empresas { get; set; } = new();
      public string EmpresasNomina { get; set; } = "";
      public string SucursalId { get; set; } = "1";
      public string SecStamp { get; set; } = "";
      public bool Activo { get; set; }
      public bool Bloqueado { get; set; }
      public bool Habilitado { get; set; }
      // Acceso de CHOFER en la app: rol de chofer con operador y empresa asignados.
      public int ChoferOperadorId { get; set; }
      public string ChoferEmpresa { get; set; } = "";
      /// <summary>
      /// A driver needs the Chofer role plus an operator id above 0 and a non-empty company; the
      /// role alone is not enough.
      /// </summary>
      public bool EsChofer => string.Equals(Rol, MovilAuthDefaults.RolChofer, StringComparison.OrdinalIgnoreCase)
                               && ChoferOperadorId > 0 && ChoferEmpresa.Length > 0;
      // Acceso de EMPLEADO en la app. Mismo anclaje doble que el
      // chofer: expediente + empresa.
      public int EmpleadoExpedienteId { get; set; }
      public string EmpleadoEmpresa { get; set; } = "";
      /// <summary>
      /// Same double anchor as EsChofer: the Empleado role, an expediente id above 0 and a company.
      /// </summary>
      public bool EsEmpleado => string.Equals(Rol, MovilAuthDefaults.RolEmpleado, StringComparison.OrdinalIgnoreCase)
                               && EmpleadoExpedienteId > 0 && EmpleadoEmpresa.Length > 0;
      public bool EsAdmin => MovilAuthDefaults.EsAdmin(Rol);
      public bool EsInterno => MovilAuthDefaults.EsInterno(Rol, EsInternoPerfil);
      /// <summary>
      /// Being active and not blocked is always required. Admins then need nothing else, while
      /// internal users, drivers and employees also need Habilitado. Chofer and Empleado are not in
      /// RolesInternos, so such users get in only through their anchored checks unless their
      /// profile says "Interno".
      /// </summary>
      public bool PuedeUsarApp => Activo && !Bloqueado
          && (EsAdmin || (EsInterno && Habilitado) || (EsChofer && Habilitado)
              || (EsEmpleado && Habilitado));
  }
