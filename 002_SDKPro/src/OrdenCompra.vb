''' <summary>
''' Type 40 and recipient 2 are fixed; assignments to either are silently ignored.
''' </summary>
Public Class OrdenCompra
    Inherits Document

    Public Overloads Property DocumentTypeID As Long
        Get
            Return 40
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 2
        End Get
        Set(value As Integer)
            'Deliberately do nothing.
        End Set
    End Property

End Class
