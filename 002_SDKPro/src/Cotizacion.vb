''' <summary>
''' Document subclass fixed to type 1 and recipient 1; its IsValidData returns the base IsValid
''' flag.
''' </summary>
Public Class Cotizacion
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 1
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

    ''' <summary>
    ''' Declared Overloads, so a call through a Document reference runs the base method instead of
    ''' this one.
    ''' </summary>
    Public Overloads Function IsValidData() As Boolean


        If MyBase.IsValidData() Then

        End If

        Return MyBase.IsValid


    End Function
End Class
