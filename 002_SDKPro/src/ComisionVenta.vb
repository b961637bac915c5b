''' <summary>
''' Fixes the document type ID at 41 and the recipient ID at 7 for this document kind; assignments
''' to either property are silently ignored.
''' </summary>
Public Class ComisionVenta
    Inherits Document

    Public Overrides Property DocumentTypeID As Long
        Get
            Return 41
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 7
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

End Class
