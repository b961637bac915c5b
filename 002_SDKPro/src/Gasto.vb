''' <summary>
''' Document subclass fixed to type 9 and recipient 2; empty setters discard any assigned value, so
''' both stay constant.
''' </summary>
Public Class Gasto
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 9
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 2
        End Get
        Set(value As Long)
        End Set
    End Property
End Class
