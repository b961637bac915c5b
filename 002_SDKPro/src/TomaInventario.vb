''' <summary>
''' Document subclass fixed to type 20 and recipient 3; empty setters discard any assigned value, so
''' both stay constant.
''' </summary>
Public Class TomaInventario
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 20
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 3
        End Get
        Set(value As Long)
        End Set
    End Property

End Class
