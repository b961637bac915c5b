''' <summary>
''' Fixes the document type ID at 65 and the recipient ID at 10 for this document kind; assignments
''' to either property are silently ignored.
''' </summary>
Public Class ComprobacionGasto
    Inherits Document

    Public Overrides Property DocumentTypeID As Long
        Get
            Return 65
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 10
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

End Class
