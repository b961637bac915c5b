/*
 * Plain data holders with no logic: MpConfigGuardarReq carries the editable subset of
 * MpConfigCobro, and both use the same FinancialEntityID key as MpCuentaBancaria.
 */
using System;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;

public sealed class MpConfigCobro
{
    public bool Listo { get; set; }
    public bool RegistroAutomatico { get; set; }
    /// <summary>
    /// Nullable, so the settings can exist with no bank account chosen.
    /// </summary>
    public long? FinancialEntityID { get; set; }
    /// <summary>
    /// Defaults to "transfer", so this is never null on a new instance, unlike the nullable
    /// FormaPago of the request.
    /// </summary>
    public string FormaPago { get; set; } = "transfer";
    public DateTime? ActualizadoEn { get; set; }
    public string? ActualizadoPor { get; set; }
}

public sealed class MpCuentaBancaria
{

    public long  FinancialEntityID { get; set; }
    public string Nombre           { get; set; } = "";
    public string? Banco           { get; set; }
    public bool Predeterminada     { get; set; }                }

public sealed class MpConfigGuardarReq
{
    public bool RegistroAutomatico { get; set; }
    public long? FinancialEntityID { get; set; } 
    public string? FormaPago { get; set; }       }

    public sealed class MpRegistroResultado
    {
        public bool Ok { get; set; }
        public bool YaRegistrado { get; set; }
        public long FinancialOperationID { get; set; }
        /// <summary>
        /// Starts empty rather than null.
        /// </summary>
        public string Mensaje { get; set; } = "";    }
