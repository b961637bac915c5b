' Holds one line item's quantity, price, cost and codes as plain properties, with nothing computed
' or checked.
Namespace Models.ProPremium
Public Class Movimiento
    Public Property aConsecutivo As Integer
    Public Property aUnidades As Double
    Public Property aPrecio As Double
    Public Property aCosto As Double
    Public Property aCodProdSer As String
    Public Property aCodAlmacen As String
    Public Property aReferencia As String
    Public Property aCodClasificacion As String
End Class
End Namespace
