''' <summary>
''' Fixes the document type ID at 66 and the recipient ID at 9 for this document kind; assignments
''' to either property are silently ignored.
''' </summary>
Public Class DispersionNomina
    Inherits Document

    Public Overrides Property DocumentTypeID As Long
        Get
            Return 66
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 9
        End Get
        Set(value As Long)
            'Deliberately do nothing.
        End Set
    End Property

End Class
