' Declares two plain data carriers: Producto holds a product's codes, names, prices, taxes,
' retentions, classification values and extra fields, and SeriesCapas holds units, exchange rate
' and the series and lot text tied to them. Neither type contains logic, so all conversion and
' validation rest with the calling code.
Namespace Models.ProPremium
Public Class Producto
    Public Property cCodigoProducto As String
    Public Property cNombreProducto As String
    Public Property cDescripcionProducto As String
    Public Property cTipoProducto As Integer
    ''' <summary>
    ''' Typed String while cFechaBaja is Date and cFechaExtra is DateTime, so no parsing or format
    ''' check happens on assignment.
    ''' </summary>
    Public Property cFechaAltaProducto As String
    Public Property cFechaBaja As Date
    Public Property cStatusProducto As Integer
    Public Property cControlExistencia As Integer
    Public Property cMetodoCosteo As Integer
    Public Property cCodigoUnidadBase As String
    Public Property cCodigoUnidadNoConvertible As String
    ''' <summary>
    ''' Price slots run cPrecio1 through cPrecio8 and then cPrecio10; there is no cPrecio9 member.
    ''' </summary>
    Public Property cPrecio1 As Double
    Public Property cPrecio2 As Double
    Public Property cPrecio3 As Double
    Public Property cPrecio4 As Double
    Public Property cPrecio5 As Double
    Public Property cPrecio6 As Double
    Public Property cPrecio7 As Double
    Public Property cPrecio8 As Double
    Public Property cPrecio10 As Double
    Public Property cImpuesto1 As Double
    Public Property cImpuesto2 As Double
    Public Property cImpuesto3 As Double
    Public Property cRetencion1 As Double
    Public Property cRetencion2 As Double
    Public Property cNombreCaracteristica1 As String
    Public Property cNombreCaracteristica2 As String
    Public Property cNombreCaracteristica3 As String
    Public Property cCodigoValorClasificacion1 As String
    Public Property cCodigoValorClasificacion2 As String
    Public Property cCodigoValorClasificacion3 As String
    Public Property cCodigoValorClasificacion4 As String
    Public Property cCodigoValorClasificacion5 As String
    Public Property cCodigoValorClasificacion6 As String
    Public Property cTextoExtra1 As String
    Public Property cTextoExtra2 As String
    Public Property cTextoExtra3 As String
    Public Property cFechaExtra As DateTime
    Public Property cImporteExtra1 As Double
    Public Property cImporteExtra2 As Double
    Public Property cImporteExtra3 As Double
    Public Property cImporteExtra4 As Double
    ''' <summary>
    ''' These three Booleans default to False, so a new Producto reports none of them until set.
    ''' </summary>
    Public Property UsaLote As Boolean
    Public Property UsaSerie As Boolean
    Public Property UsePedimento As Boolean
End Class

Public Class SeriesCapas
    ''' <summary>
    ''' Unset Double members read as 0, including aTipoCambio.
    ''' </summary>
    Public Property aUnidades As Double
    Public Property aTipoCambio As Double
    Public Property aSeries As String
    Public Property aPedimento As String
    Public Property aAgencia As String
    ''' <summary>
    ''' aFechaPedimento, aFechaFabricacion and aFechaCaducidad are Strings, so no date format is
    ''' enforced.
    ''' </summary>
    Public Property aFechaPedimento As String
    Public Property aNumeroLote As String
    Public Property aFechaFabricacion As String
    Public Property aFechaCaducidad As String
End Class

End Namespace
