''' <summary>
''' Document subclass fixed to type 24 and recipient 3; empty setters discard any assigned value,
''' keeping both constant.
''' </summary>
Public Class SalidaInsumo
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 24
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
