Public Class EntregaConsignacion
    Inherits Document


    ''' <summary>
    ''' Type 22 with recipient 1; both are constant, so setting them has no effect.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 22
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
