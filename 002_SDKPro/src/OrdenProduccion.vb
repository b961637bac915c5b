''' <summary>
''' Type 47 and recipient 3 are fixed; assignments to either are silently ignored.
''' </summary>
Public Class OrdenProduccion
    Inherits Document

    Public Overloads Property DocumentTypeID As Long
        Get
            Return 47
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 3
        End Get
        Set(value As Integer)
            'Deliberately do nothing.
        End Set
    End Property

End Class
