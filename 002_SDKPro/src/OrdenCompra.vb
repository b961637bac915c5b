''' <summary>
''' Fixes the document type ID at 40 and the recipient ID at 2 for this document kind; assignments
''' to either property are silently ignored.
''' </summary>
Public Class OrdenCompra
    Inherits Document

    Public Overrides Property DocumentTypeID As Long
        Get
            Return 40
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 2
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

End Class
