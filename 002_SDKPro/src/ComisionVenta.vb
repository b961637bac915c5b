''' <summary>
''' Type 41 and recipient 7 are fixed; assignments to either are silently ignored.
''' </summary>
Public Class ComisionVenta
    Inherits Document

    Public Overloads Property DocumentTypeID As Long
        Get
            Return 41
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 7
        End Get
        Set(value As Integer)
            'Deliberately do nothing.
        End Set
    End Property

End Class
