''' <summary>
''' Pins a Document to type 4 with recipient 1; DevolucionCompra shares type 4 with recipient 2, so
''' only the recipient differs.
''' </summary>
Public Class DevolucionVenta
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 4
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
