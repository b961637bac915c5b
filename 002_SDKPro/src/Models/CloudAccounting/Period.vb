' One fiscal-year period with its date range, next folio and adjustment flag. Number is a String,
' unlike FiscalYear.Number.
Namespace Models.CloudAccounting
Public Class Period
    Public Property Number As String
    Public Property InitialDate As Date
    Public Property FinalDate As Date
    Public Property NextFolio As Integer
    Public Property IsAdjustmentPeriod As Boolean
End Class
End Namespace
