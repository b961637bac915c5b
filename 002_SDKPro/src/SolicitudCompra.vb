Public Class SolicitudCompra
    Inherits Document


    ''' <summary>
    ''' Type 49 with recipient 2; writes to either property are discarded.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 49
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 2
        End Get
        Set(value As Integer)
        End Set
    End Property
End Class
