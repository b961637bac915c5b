''' <summary>
''' Document subclass fixed to type 63 and recipient 7; empty setters discard any assigned value,
''' keeping both constant.
''' </summary>
Public Class ReciboNomina
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 63
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 7
        End Get
        Set(value As Long)
        End Set
    End Property
End Class
