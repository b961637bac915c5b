Public Class CompraActivo
    Inherits Document


    ''' <summary>
    ''' Type 10 with recipient 2; the setters ignore assigned values.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 10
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
