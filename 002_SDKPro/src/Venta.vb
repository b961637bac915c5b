''' <summary>
''' Document subclass fixed to type 2 and recipient 1; empty setters discard any assigned value,
''' keeping both constant.
''' </summary>
Public Class Venta
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 2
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
