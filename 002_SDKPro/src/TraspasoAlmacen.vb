''' <summary>
''' Document subclass fixed to type 18 and recipient 4; empty setters discard any assigned value, so
''' both stay constant.
''' </summary>
Public Class TraspasoAlmacen
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 18
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 4
        End Get
        Set(value As Long)
        End Set
    End Property

End Class
