Public Class Entrega
    Inherits Document


    ''' <summary>
    ''' Shares type 3 with RecepcionCompra; recipient 1 here versus 2 there is the only difference.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 3
        End Get
        Set(value As Long)
        End Set
    End Property


    Public Overloads Property DocRecipientID As Integer
        Get
            Return 1
        End Get
        Set(value As Integer)
        End Set
    End Property

    Private Function ValidData() As Boolean

        Return True

    End Function

End Class
