' Extends the plain line-item shape with five discount slots and tax fields, all as bare
' properties that hold whatever a caller assigns.
Namespace Models.ProPremium
Public Class MovimientoCDESCTOS
    ''' <summary>
    ''' This is Long here, while the plainer line-item class uses Integer.
    ''' </summary>
    Public Property aConsecutivo As Long
    Public Property aUnidades As Double
    Public Property aPrecio As Double
    Public Property aCosto As Double
    ''' <summary>
    ''' Each discount has both a percentage and an amount, and nothing keeps the pair consistent.
    ''' </summary>
    Public Property aPorcDescto1 As Double
    Public Property aImporteDescto1 As Double
    Public Property aPorcDescto2 As Double
    Public Property aImporteDescto2 As Double
    Public Property aPorcDescto3 As Double
    Public Property aImporteDescto3 As Double
    Public Property aPorcDescto4 As Double
    Public Property aImporteDescto4 As Double
    Public Property aPorcDescto5 As Double
    Public Property aImporteDescto5 As Double
    Public Property aCodProdSer As String
    Public Property aCodAlmacen As String
    Public Property aReferencia As String
    Public Property aCodClasificacion As String
    ''' <summary>
    ''' TaxPerc stays zero unless set.
    ''' </summary>
    Public Property TaxTypeID As Integer
    Public Property TaxPerc As Double
End Class
End Namespace
