/*
 * States of dbo.BuzonEntrante.Estado and of the AI step of a received PO, written from their
 * callers (BuzonOCService); the stored value is the name.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

public static class BuzonEstados
{
    public const string Pendiente = "Pendiente";
    public const string Aprobada = "Aprobada";
    public const string Rechazada = "Rechazada";
    public const string Duplicado = "Duplicado";
    public const string IaAmbigua = "IaAmbigua";
    public const string Incompleta = "Incompleta";
    public const string PendienteValidacion = "PendienteValidacion";
    public const string RevisadaSinAnexo = "RevisadaSinAnexo";
}

public enum EstadoIaOc { Ok, Encolada, Cuota, Error }
