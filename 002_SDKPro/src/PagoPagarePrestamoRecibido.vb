Public Class PagoPagarePrestamoRecibido
    Inherits Document


    ''' <summary>
    ''' Fixed type 71 with recipient 9; the setters discard any assigned value.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 71
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 9
        End Get
        Set(value As Integer)
        End Set
    End Property

End Class
