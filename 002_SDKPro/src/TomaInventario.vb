Public Class TomaInventario
    Inherits Document


    ''' <summary>
    ''' Type 20 with recipient 3; the empty setters make assignments no-ops.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 20
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 3
        End Get
        Set(value As Integer)
        End Set
    End Property

End Class
