Public Class ReciboNomina
    Inherits Document


    ''' <summary>
    ''' Type 63 with recipient 7, the only class here that uses recipient 7.
    ''' </summary>
    Public Overloads Property DocumentTypeID As Long
        Get
            Return 63
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overloads Property DocRecipientID As Integer
        Get
            Return 7
        End Get
        Set(value As Integer)
        End Set
    End Property
End Class
