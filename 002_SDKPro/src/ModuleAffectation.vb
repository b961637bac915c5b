''' <summary>
''' Holds a module's ID and name, an integer stock affectation, and a recipient's ID and name.
''' </summary>
Public Class ModuleAffectation
    Public Property ModuleID As Long
    Public Property ModuleName As String
    Public Property StockAffectation As Integer
    Public Property RecipientID As Long
    Public Property RecipientName As String

End Class
