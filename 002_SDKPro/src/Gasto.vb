Public Class Gasto
    Inherits Document


    ''' <summary>
    ''' Type 9 with recipient 2; both are constant and assignments are ignored.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 9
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
