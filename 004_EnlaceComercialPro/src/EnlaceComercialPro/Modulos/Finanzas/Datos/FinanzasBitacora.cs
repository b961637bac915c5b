/*
 * Appends one audit row per call to comercial.FinanzasBitacora, inside the caller's transaction
 * when tx is given.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using System.Data;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>
/// Bitácora del módulo de Finanzas: quién hizo cada acción trazable. Tabla propia
/// en el esquema comercial (comercial.FinanzasBitacora).
/// </summary>
public static class FinanzasBitacora
{
  /// <summary>Inserta un evento. Usuario/acción se acotan a 60 caracteres y detalle
  /// no crece sin límite; truncar aquí evita que un valor largo aborte el guardado.</summary>
  public static async Task RegistrarAsync(Microsoft.Data.SqlClient.SqlConnection db, string usuario,
      string accion, string detalle, string? ip = null, IDbTransaction? tx = null)
  {
    // A null detalle is stored as null, and longer text keeps only its first 4000 characters.
    if (detalle != null && detalle.Length > 4000) detalle = detalle.Substring(0, 4000);
    // A blank user becomes "Sistema", and user and action keep at most 60 characters, so a
    // 75-character action is stored as its first 60. accion must not be null, since its Length is
    // read.
    await db.ExecuteAsync(@"INSERT INTO comercial.FinanzasBitacora (Usuario, Accion, Detalle, IP)
      VALUES (@usuario, @accion, @detalle, @ip)",
      new { usuario = string.IsNullOrWhiteSpace(usuario) ? "Sistema" : usuario.Length > 60 ? usuario.Substring(0, 60) : usuario,
            accion = accion.Length > 60 ? accion.Substring(0, 60) : accion, detalle, ip }, tx);
  }
}
