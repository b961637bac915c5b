''' <summary>
''' Document subclass fixed to type 23 and recipient 1; empty setters discard any assigned value, so
''' both stay constant.
''' </summary>
Public Class DevolucionConsignacion
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 23
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 1
        End Get
        Set(value As Long)
        End Set
    End Property

End Class
