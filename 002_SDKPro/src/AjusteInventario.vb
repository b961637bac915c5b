''' <summary>
''' Document subclass pinned to type 19 and recipient 3; both setters are empty, so assigned values
''' are discarded.
''' </summary>
Public Class Ajusteinventario
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 19
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 3
        End Get
        Set(value As Long)
        End Set
    End Property

End Class
