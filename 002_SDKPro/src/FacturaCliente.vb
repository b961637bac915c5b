''' <summary>
''' Pins a Document to type 5 with recipient 1; FacturaCompra shares type 5 with recipient 2, so
''' only the recipient differs.
''' </summary>
Public Class FacturaCliente
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 5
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
