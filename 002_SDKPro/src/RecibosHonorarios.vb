''' <summary>
''' Pins a Document to type 8 with recipient 1; ReciboHonorariosProveedor shares type 8 with
''' recipient 2, so only the recipient differs.
''' </summary>
Public Class RecibosHonorarios
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 8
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
