''' <summary>
''' Shares type 4 with DevolucionVenta; only the recipient differs, 2 here versus 1 there.
''' </summary>
Public Class DevolucionCompra
    Inherits Document


    Public Overloads Property DocumentTypeID As Long
        Get
            Return 4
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
