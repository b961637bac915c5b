Public Class ReciboDonativo
    Inherits Document


    ''' <summary>
    ''' Type 12 with recipient 1; both are constant and writes are discarded.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 12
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
