Namespace Models.QR
''' <summary>
''' Amounts such as Importe and Propina and dates such as Fecha and FechaFactura are strings, so the
''' reader must handle parsing and culture. UUIDFactura and Uuid are separate fields, and nothing
''' here ties them together.
''' </summary>
Public Class Solicitud
	''' <returns>Int32</returns>
	Public Property SolId As Integer
	''' <returns>Int32</returns>
	Public Property UsrcId As Integer
	''' <returns>String</returns>
	Public Property RfcReceptor As String
	''' <returns>String</returns>
	Public Property RazonSocial As String
	''' <returns>String</returns>
	Public Property Propina As String
	''' <returns>String</returns>
	Public Property CodigoPostal As String
	''' <returns>String</returns>
	Public Property UsoCfdi As String
	''' <returns>String</returns>
	Public Property RegimenFiscal As String
	''' <returns>String</returns>
	Public Property Importe As String
	''' <returns>String</returns>
	Public Property Mesero As String
	''' <returns>String</returns>
	Public Property EmailReceptor As String
	''' <returns>String</returns>
	Public Property EmailReceptor2 As String
	''' <returns>String</returns>
	Public Property TelefonoReceptor As String
	''' <returns>String</returns>
	Public Property Usuario As String
	''' <returns>Int32</returns>
	Public Property EstadoSolicitud As Integer
	''' <returns>Int32</returns>
	Public Property EstadoFactura As Integer
	''' <returns>String</returns>
	Public Property Fecha As String
	''' <returns>String</returns>
	Public Property FechaFactura As String
	''' <returns>String</returns>
	Public Property UUIDFactura As String
	''' <returns>String</returns>
	Public Property Ticket As String
	''' <returns>String</returns>
	Public Property Uuid As String
	''' <returns>String</returns>
	Public Property FormaPago As String
End Class
''' <summary>
''' This shares its name with EncabezadoResp in SDKPro.Models.QR.Post but lacks cliente, token and
''' email; qualify it when both namespaces are imported.
''' </summary>
Public Class EncabezadoResp
	''' <summary>
	'''Código de Error
	''' </summary>
	''' <returns>String</returns>
	Public Property codError As String
	''' <summary>
	'''Descripción del Error
	''' </summary>
	''' <returns>String</returns>
	Public Property descError As String
	''' <summary>
	'''Número de Registros con error
	''' </summary>
	''' <returns>String</returns>
	Public Property numReg As String
End Class

''' <summary>
''' Solicitudes stays Nothing unless assigned, so check it before iterating. A False Success does
''' not by itself show that the request failed.
''' </summary>
Public Class ResponseSolicitudes
	''' <returns>List(Of Solicitud)</returns>
	Public Property Solicitudes As List(Of Solicitud)
	''' <returns>EncabezadoResp</returns>
	Public Property encabezadoResp As EncabezadoResp
	''' <summary>
	'''Verdadero cuando la solicitud fue existosa y tiene facturas generadas. 
	'''Falso cuando la solicitud fue exitosa pero las facturas no generaron. 
	''' </summary>
	''' <returns>Boolean</returns>
	Public Property Success As Boolean
End Class
End Namespace
