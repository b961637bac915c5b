''' <summary>
''' Document subclass fixed to type 40 and recipient 1, with a private ValidData that reports the
''' base IsValid flag.
''' </summary>
Public Class Pedido
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 40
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


        If IsValidData() Then

        End If

        ' The result is read from MyBase.IsValid, not from the IsValidData call above.
        Return MyBase.IsValid


    End Function
End Class
