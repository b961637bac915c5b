''' <summary>
''' Fixes the document type ID at 43 and the recipient ID at 1 for this document kind; assignments
''' to either property are silently ignored.
''' </summary>
Public Class CambioMercancia
    Inherits Document

    Public Overrides Property DocumentTypeID As Long
        Get
            Return 43
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 1
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

End Class
