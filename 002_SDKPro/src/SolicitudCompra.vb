Public Class SolicitudCompra
    Inherits Document


    ''' <summary>
    ''' Type 49 with recipient 2; writes to either property are discarded.
    ''' </summary>
    Public Overrides Property DocumentTypeID As Long
        Get
            Return 49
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
