''' <summary>
''' Document subclass fixed to type 12 and recipient 1; empty setters discard any assigned value, so
''' both stay constant.
''' </summary>
Public Class ReciboDonativo
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 12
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
