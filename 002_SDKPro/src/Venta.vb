Public Class Venta
    Inherits Document


    ''' <summary>
    ''' Type 2 with recipient 1, constant regardless of any assignment.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 2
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
