''' <summary>
''' Type 44 and recipient 1 are fixed; both setters discard any value.
''' </summary>
Public Class CartaPorte
    Inherits Document

    Public Overloads Property DocumentTypeID As Long
        Get
            Return 44
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 1
        End Get
        Set(value As Integer)
            'Deliberately do nothing.
        End Set
    End Property

End Class
