Namespace Models.QR.Post
''' <summary>
''' This has the same fields as EncabezadoRespSolicitudes, but at the top level instead of wrapped
''' in encabezadoResp. numReg is a String, so parse it before using it as a count.
''' </summary>
Public Class ErrorResponseLogin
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
''' The error header sits under encabezadoResp, the same property name that ResponseLogin and
''' ResponseSolicitudEstatus use.
''' </summary>
Public Class ErrorResponseSolicitudes
	''' <returns>EncabezadoRespSolicitudes</returns>
	Public Property encabezadoResp As EncabezadoRespSolicitudes
End Class
Public Class EncabezadoRespSolicitudes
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
''' Another class named EncabezadoResp exists in SDKPro.Models.QR, so code importing both namespaces
''' must qualify the name. cliente defaults to 0, not Nothing.
''' </summary>
Public Class EncabezadoResp
	''' <summary>
	'''Id del Cliente
	''' </summary>
	''' <returns>Int32</returns>
	Public Property cliente As Integer
	''' <summary>
	'''Token del Cliente
	''' </summary>
	''' <returns>String</returns>
	Public Property token As String
	''' <summary>
	'''Email del Cliente
	''' </summary>
	''' <returns>String</returns>
	Public Property email As String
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
''' EncabezadoResp resolves to the class in this namespace, not the one in SDKPro.Models.QR.
''' </summary>
Public Class ResponseLogin
	''' <returns>EncabezadoResp</returns>
	Public Property encabezadoResp As EncabezadoResp

End Class
''' <summary>
''' Errores stays Nothing until assigned, so check it before iterating.
''' </summary>
Public Class EncabezadoRespSolicitudEstatus
	''' <returns>List(Of EncabezadoRespSolicitudes)</returns>
	Public Property Errores As List(Of EncabezadoRespSolicitudes)
	''' <summary>
	'''Número de Registros con error
	''' </summary>
	''' <returns>String</returns>
	Public Property numReg As String
End Class

''' <summary>
''' Both described meanings of Success assume the request succeeded, so False alone does not mark a
''' failed request; read encabezadoResp as well.
''' </summary>
Public Class ResponseSolicitudEstatus
	''' <returns>EncabezadoRespSolicitudEstatus</returns>
	Public Property encabezadoResp As EncabezadoRespSolicitudEstatus
	''' <summary>
	'''Verdadero cuando la solicitud fue existosa y tiene facturas generadas. 
	'''Falso cuando la solicitud fue exitosa pero las facturas no generaron. 
	''' </summary>
	''' <returns>Boolean</returns>
	Public Property Success As Boolean
End Class
End Namespace
