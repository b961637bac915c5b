' Holds one address record as plain auto-implemented properties, with no validation or behavior.
' Unset strings stay Nothing and the two Integer type fields stay zero until a caller assigns
' them.
Namespace Models.ProPremium
Public Class Direccion
    Public Property cCodCteProv As String
    Public Property cTipoCatalogo As Integer
    Public Property cTipoDireccion As Integer
    Public Property cNombreCalle As String
    Public Property cNumeroExterior As String
    Public Property cNumeroInterior As String
    Public Property cColonia As String
    Public Property cCodigoPostal As String
    ''' <summary>
    ''' There are four separate phone slots, and nothing here orders, fills or checks them.
    ''' </summary>
    Public Property cTelefono1 As String
    Public Property cTelefono2 As String
    Public Property cTelefono3 As String
    Public Property cTelefono4 As String
    Public Property cEmail As String
    Public Property cDireccionWeb As String
    Public Property cCiudad As String
    Public Property cEstado As String
    Public Property cPais As String
    Public Property cTextoExtra As String
    ''' <summary>
    ''' This defaults to False and is the only property without the c prefix.
    ''' </summary>
    Public Property EsDireccionPrincipal As Boolean
End Class
End Namespace
