''' <summary>
''' Fixes the document type ID at 44 and the recipient ID at 1 for this document kind; assignments
''' to either property are silently ignored.
''' </summary>
Public Class CartaPorte
    Inherits Document

    Public Overrides Property DocumentTypeID As Long
        Get
            Return 44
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
