''' <summary>
''' Document subclass reporting type 10 and recipient 2; ReembolsoCliente returns the same pair, and
''' the empty setters drop writes.
''' </summary>
Public Class CompraActivo
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 10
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
