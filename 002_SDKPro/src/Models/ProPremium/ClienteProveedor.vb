Namespace Models.ProPremium
''' <summary>
''' Customer/supplier record of the classic SDK facade. cTipoCliente: 1 customer, 2 customer and
''' supplier, 3 supplier.
''' </summary>
Public Class ClienteProveedor
    Public Property cCodigoCliente As String
    Public Property cRazonSocial As String
    Public Property cRFC As String
    Public Property cLimiteCreditoCliente As Double
    Public Property cLimiteCreditoProveedor As Double
    Public Property cTipoCliente As Integer
End Class
End Namespace
