''' <summary>
''' Document subclass fixed to type 3 and recipient 1; setters discard writes, and the private
''' ValidData always returns True.
''' </summary>
Public Class Entrega
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 3
        End Get
        Set(value As Long)
        End Set
    End Property


    Public Overrides Property DocRecipientID As Long
        Get
            Return 1
        End Get
        Set(value As Long)
        End Set
    End Property

    Private Function ValidData() As Boolean

        Return True

    End Function

End Class
