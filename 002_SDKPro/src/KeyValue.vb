''' <summary>
''' Pairs a Long key with a String value as a plain data holder.
''' </summary>
Public Class KeyValue
    Public Property Key As Long
    Public Property Value As String
End Class
