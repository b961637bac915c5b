''' <summary>
''' Pins a Document to type 6 with recipient 1; NotaCreditoProveedor shares type 6 with recipient 2,
''' so only the recipient differs.
''' </summary>
Public Class NotaCreditoCliente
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
            Return 1
        End Get
        Set(value As Long)
        End Set
    End Property
End Class
