''' <summary>
''' Document subclass fixed to type 71 and recipient 9; empty setters discard any assigned value, so
''' both stay constant.
''' </summary>
Public Class PagoPagarePrestamoRecibido
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 71
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 9
        End Get
        Set(value As Long)
        End Set
    End Property

End Class
