' Carries a document's header values as settable properties with no logic. Numeric fields start at
' zero and aFecha at Date.MinValue until assigned.
Namespace Models.ProPremium
Public Class Documento
    ''' <summary>
    ''' The folio is typed Double, not Integer.
    ''' </summary>
    Public Property aFolio As Double
    Public Property aNumMoneda As Integer
    Public Property aTipoCambio As Double
    Public Property aImporte As Double
    Public Property aDescuentoDoc1 As Double
    Public Property aDescuentoDoc2 As Double
    Public Property aSistemaOrigen As Integer
    ''' <summary>
    ''' Unlike the Integer fields, aCodConcepto is a Long.
    ''' </summary>
    Public Property aCodConcepto As Long
    Public Property aSerie As String
    Public Property aFecha As Date
    Public Property aCodigoCteProv As String
    Public Property aCodigoAgente As String
    Public Property aReferencia As String
    Public Property aAfecta As Integer
    Public Property aGasto1 As Double
    Public Property aGasto2 As Double
    Public Property aGasto3 As Double


End Class
End Namespace
