''' <summary>
''' Pins a Document to type 6 with recipient 2; NotaCreditoCliente shares type 6 with recipient 1,
''' so only the recipient differs.
''' </summary>
Public Class NotaCreditoProveedor
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 6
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
