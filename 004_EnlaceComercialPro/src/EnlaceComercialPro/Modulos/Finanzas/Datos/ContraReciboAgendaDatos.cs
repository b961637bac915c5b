/*
 * Keeps receipts for received invoices in ceContraReciboAgenda. Each receipt has invoice anchors
 * in ceContraReciboFactura that carry the four agenda dates: due, letter, payment and effective.
 * The usual order is to ensure the tables, insert one anchor per invoice with null dates, and then
 * copy anchor dates onto the receipt with AplicarFechasAsync or RestaurarFechasAsync. The unique
 * index on ContraReciboID and DocumentID makes a second anchor for the same invoice on the same
 * receipt fail. Every method takes an optional transaction so it can share the caller's.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>Datos del Control de facturas recibidas (ceContraRecibo* + sobrescritura de fechas de agenda).</summary>
public static class ContraReciboAgendaDatos
{
    /// <summary>Asegura las tablas del control (DDL idempotente).</summary>
    public static Task AsegurarTablaAsync(IDbConnection db,IDbTransaction? t)=>db.ExecuteAsync(
        "IF OBJECT_ID('dbo.ceContraReciboAgenda','U') IS NULL BEGIN CREATE TABLE dbo.ceContraReciboAgenda(Id INT IDENTITY PRIMARY KEY,ProveedorId INT NOT NULL DEFAULT(0),FechaCaptura DATE NOT NULL,FechaRecepcion DATE NULL,FechaContraRecibo DATE NULL,ContraReciboNo NVARCHAR(100) NULL,NroFactura NVARCHAR(100) NULL,FacturaFecha DATE NULL,FacturaImporte DECIMAL(18,2) NULL,DocumentID BIGINT NULL,FolioDoc NVARCHAR(50) NULL,Clasificacion NVARCHAR(20) NOT NULL DEFAULT('PENDIENTE'),NotaCliente NVARCHAR(500) NULL,Estatus NVARCHAR(20) NOT NULL DEFAULT('CAPTURADO'),FLQ_HdrID NVARCHAR(400) NULL,FLQ_Proveedor NVARCHAR(400) NULL,FLQ_Fecha DATE NULL,FLQ_Serie NVARCHAR(100) NULL,FLQ_Folio NVARCHAR(100) NULL,FLQ_Importe DECIMAL(18,2) NULL,FLQ_UUID NVARCHAR(50) NULL,FLQ_RFC NVARCHAR(40) NULL,CapturaManual BIT NOT NULL DEFAULT(0),FVencimiento DATE NULL,FLetra DATE NULL,FPago DATE NULL,FEfectiva DATE NULL,UsuarioCrea NVARCHAR(100) NULL,CreadoEn DATETIME2(0) NOT NULL DEFAULT(SYSDATETIME()),UsuarioActualiza NVARCHAR(100) NULL,ActualizadoEn DATETIME2(0) NULL);CREATE INDEX IX_ceContraReciboAgenda_DocumentID ON dbo.ceContraReciboAgenda(DocumentID);CREATE INDEX IX_ceContraReciboAgenda_FechaCaptura ON dbo.ceContraReciboAgenda(FechaCaptura);END;"+
        "IF OBJECT_ID('dbo.ceContraReciboFactura','U') IS NULL BEGIN CREATE TABLE dbo.ceContraReciboFactura(Id INT IDENTITY PRIMARY KEY,ContraReciboID INT NOT NULL,FolioDoc NVARCHAR(50) NOT NULL,DocumentID BIGINT NOT NULL,NotasFactura NVARCHAR(200) NULL,Actualiza NVARCHAR(30) NOT NULL DEFAULT('Todos'),FVencimiento DATE NULL,FLetra DATE NULL,FPago DATE NULL,FEfectiva DATE NULL,CreadoEn DATETIME2(0) NOT NULL DEFAULT(SYSDATETIME()),ActualizadoEn DATETIME2(0) NULL);CREATE UNIQUE INDEX UX_ceContraReciboFactura_CR_Doc ON dbo.ceContraReciboFactura(ContraReciboID,DocumentID);CREATE INDEX IX_ceContraReciboFactura_DocumentID ON dbo.ceContraReciboFactura(DocumentID);END;",null,t);

    /// <summary>Inserta la ancla de la factura (fechas NULL).</summary>
    public static Task CapturarFacturaAsync(IDbConnection db,IDbTransaction? t,int idCR,string? folio,long documentId,DateTime fechaCR)=>db.ExecuteAsync(
        "INSERT INTO dbo.ceContraReciboFactura(ContraReciboID,FolioDoc,DocumentID,Actualiza,FVencimiento,FLetra,FPago,FEfectiva) VALUES(@idCR,@folio,@documentId,'Todos',NULL,NULL,NULL,NULL)",
        new{idCR,folio,documentId,fechaCR},t);

    /// <summary>Copia las fechas de las facturas al contra recibo y devuelve el número de facturas.</summary>
    public static async Task<int> AplicarFechasAsync(IDbConnection db,IDbTransaction? t,int idCR)
    {
        await db.ExecuteAsync(
            "UPDATE ra SET ra.FVencimiento=rf.FVencimiento,ra.FLetra=rf.FLetra,ra.FPago=rf.FPago,ra.FEfectiva=rf.FEfectiva FROM dbo.ceContraReciboFactura rf INNER JOIN dbo.ceContraReciboAgenda ra ON ra.Id=rf.ContraReciboID WHERE ra.Id=@idCR AND rf.Actualiza IN('Letra/Vencimiento','Todos')",new{idCR},t);
        // Counts every anchor on the receipt, including those not marked for update, so the count
        // can exceed the number of anchors that supplied dates. The count is 0 when there are
        // none.
        return await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.ceContraReciboFactura WHERE ContraReciboID=@idCR",new{idCR},t);
    }

    /// <summary>Restaura las fechas desde la ancla 'Todos'.</summary>
    public static Task RestaurarFechasAsync(IDbConnection db,IDbTransaction? t,int idCR)=>db.ExecuteAsync(
        "UPDATE ra SET ra.FVencimiento=rf.FVencimiento,ra.FLetra=rf.FLetra,ra.FPago=rf.FPago,ra.FEfectiva=rf.FEfectiva FROM dbo.ceContraReciboFactura rf INNER JOIN dbo.ceContraReciboAgenda ra ON ra.Id=rf.ContraReciboID WHERE ra.Id=@idCR AND rf.Actualiza='Todos'",new{idCR},t);
}
