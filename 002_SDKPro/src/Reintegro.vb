Public Class Reintegro
    Inherits Document


    ''' <summary>
    ''' Fixed type 67 with recipient 9; assigning either property has no effect.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 67
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 9
        End Get
        Set(value As Integer)
        End Set
    End Property

End Class
