Public Class RecibosHonorarios
    Inherits Document


    ''' <summary>
    ''' Shares type 8 with ReciboHonorariosProveedor; recipient 1 here versus 2 there.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 8
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 1
        End Get
        Set(value As Integer)
        End Set
    End Property
End Class
