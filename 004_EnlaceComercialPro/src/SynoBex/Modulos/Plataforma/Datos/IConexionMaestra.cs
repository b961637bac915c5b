/*
 * Contract for opening the master connection and the principal connection that is not routed, with
 * a flag telling whether a connection is available.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>Único dueño de la apertura de la conexión maestra.</summary>
public interface IConexionMaestra
{
    IDbConnection AbrirMaestra();
    /// <summary>«Conexión Principal» NO RUTEADA a la empresa activa.</summary>
    IDbConnection AbrirPrincipal();
    bool HayConexion { get; }
}
