''' <summary>
''' Document subclass fixed to type 67 and recipient 9; empty setters discard any assigned value,
''' keeping both constant.
''' </summary>
Public Class Reintegro
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 67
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
