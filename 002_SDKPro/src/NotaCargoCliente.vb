Public Class NotaCargoCliente
    Inherits Document


    ''' <summary>
    ''' Shares type 7 with NotaCargoProveedor; recipient 1 here versus 2 there.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 7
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
