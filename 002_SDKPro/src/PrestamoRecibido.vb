Public Class PrestamoRecibido
    Inherits Document


    ''' <summary>
    ''' Overrides Document's property, so reads through a Document reference also get 26.
    ''' </summary>
    Public Overrides Property DocumentTypeID As Long
        Get
            Return 26
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 9
        End Get
        Set(value As Long)
        End Set
    End Property

End Class
