Public Class PrestamoRecibido
    Inherits Document


    ''' <summary>
    ''' Overloads shadows Document's property, so reads through a Document reference get the base
    ''' value, not 26.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 26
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
