''' <summary>
''' Document subclass fixed to type 34 and recipient 1; empty setters discard any assigned value, so
''' both stay constant.
''' </summary>
Public Class PrevisionVenta
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 34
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
