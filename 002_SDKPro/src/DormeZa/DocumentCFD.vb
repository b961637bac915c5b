' Describes one row of the DocDocumentCFD table as a KonnectorCatalog entity. TableName and
' PrimaryKey name the table and its key column, XmlValidations marks which columns are required,
' and ID exposes DocumentID as the record identifier. The remaining auto-properties hold the
' document's CFD and CFDI values as plain fields with no logic of their own.
Imports SDKPro
Imports DormeZa.ORM
Imports System.Xml.Linq

Namespace Global.DormeZa
Public Class DocumentCFD
  Inherits KonnectorCatalog
  Public Overrides ReadOnly Property TableName As String
    Get
      TableName = "DocDocumentCFD"
    End Get
  End Property

  Public Overrides ReadOnly Property PrimaryKey As String
    Get
      PrimaryKey = "DocumentID"
    End Get
  End Property

  ''' <summary>
  ''' A new XDocument is built on every read, so callers never share or modify one cached instance.
  ''' Only DocumentID and FinancialOperationID carry required="true". The embedded expression writes
  ''' an empty string as each column element's content.
  ''' </summary>
  Public Overrides ReadOnly Property XmlValidations() As XDocument
      Get
          Dim mValidations As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
          With mValidations
              .Add(
                  <validations>
                      <table name='DocDocumentCFD'>
                          <column name='DocumentID' required="true">
                              <%= "" %>
                          </column>
                          <column name='FinancialOperationID' required="true">
                              <%= "" %>
                          </column>

                      </table>
                  </validations>
              )
          End With
          Return (mValidations)
      End Get
  End Property

  ''' <summary>
  ''' The getter widens the Integer DocumentID to Long. The setter discards its value, so assigning
  ''' ID changes nothing; assign DocumentID instead.
  ''' </summary>
  Public Overrides Property ID As Long
    Get
      ID = DocumentID
    End Get
    Set(value As Long)
    End Set
  End Property

  Public Sub New()
    ' Sets the inherited ManualBindPrimaryKey flag on every new instance before any property is
    ' assigned.
    ManualBindPrimaryKey = True
  End Sub
  ''' <summary>
  ''' This is stored as Integer even though ID is Long, so key values above Integer.MaxValue cannot
  ''' be held here.
  ''' </summary>
  Public Property DocumentID As Integer
  Public Property FinancialOperationID As Integer
  Public Property CFDFileXML As String
  Public Property CFDFilePDF As String
  Public Property CFDSello As String
  Public Property CFDCadenaOriginal As String
  Public Property CFDCertificado As String
  Public Property CFDAprobacion As String
  Public Property CFDIFolioFiscal As String
  ''' <summary>
  ''' The certification and issue dates are kept as text, unlike CFDCancelRequestedOn.
  ''' </summary>
  Public Property CFDIFechaCertificacion As String
  Public Property CFDINumSerieCertificadoSAT As String
  Public Property CFDINumSerieCertificadoEmisor As String
  Public Property CFDISelloDigitalSAT As String
  Public Property CFDISelloDigitalEmisor As String
  Public Property CFDICadenaOriginalCFDI As String
  Public Property CFDITimbreImage As String
  Public Property CFDIFechaExpedicion As String

  Public Property CFDFormOfPaymentIDs As String
  Public Property CFDFormOfPayment As String
  Public Property CFDMetodoDePago As String
  Public Property CFDBankAccounts As String
  Public Property PAC As Short
  Public Property CFDStatusID As Integer
  Public Property CFDStatusError As String
  Public Property CFDCancelledStatusID As Integer
  Public Property CFDCancelStatusError As String
  Public Property CFDDocumentID As Integer
  Public Property TipoComprobanteID As Short
  Public Property RFC As String
  Public Property Folio As String
  Public Property Serie As String
  Public Property Anexo20Ver As String
  Public Property ReceptorUsoCFDI As String
  Public Property MetodoPago As String
  Public Property FormaPago As String

  Public Property XMLCEPSello As String
  Public Property XMLCEPNoCertificado As String
  Public Property XMLCEPCadenaCDA As String
  Public Property TipoCadenaPago As String

  Public Property CFDResponseValue As String

  Public Property CFDClaveConfirmacion As String

  Public Property CFDTipoRelacion As String

  Public Property LugarExpedicion As String

  Public Property CFDUUIDRelacionados As String

  Public Property CFDCancelApprovalStatusID As Short
  ''' <summary>
  ''' Because this Date is not nullable, an instance that never sets it holds Date's default value,
  ''' which is Date.MinValue.
  ''' </summary>
  Public Property CFDCancelRequestedOn As Date

  Public Property ExportID As String
End Class
End Namespace
