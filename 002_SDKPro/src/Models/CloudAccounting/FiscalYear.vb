' A numbered fiscal year with its next folio number and a list of Period objects.
Namespace Models.CloudAccounting
Public Class FiscalYear
    Public Property Number As Integer
    Public Property NextFolio As Integer
    Public Property Periods As List(Of Period)
End Class
End Namespace
