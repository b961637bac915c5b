Public Class NotaCreditoCliente
    Inherits Document


    ''' <summary>
    ''' Shares type 6 with NotaCreditoProveedor; recipient 1 here versus 2 there.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 6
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
End Class
