''' <summary>
''' Fixes the document type ID at 47 and the recipient ID at 3 for this document kind; assignments
''' to either property are silently ignored.
''' </summary>
Public Class OrdenProduccion
    Inherits Document

    Public Overrides Property DocumentTypeID As Long
        Get
            Return 47
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 3
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

End Class
