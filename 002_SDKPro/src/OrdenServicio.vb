Public Class OrdenServicio
    Inherits Document


    ''' <summary>
    ''' Type 15 with recipient 1; the empty setters discard writes.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 15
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
