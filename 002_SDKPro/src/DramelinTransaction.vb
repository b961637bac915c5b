''' <summary>
''' Catalog row for a sync transaction, stored in engDramelinTransaction.
''' </summary>
Public Class WopenTransaction
    Inherits ORM.KonnectorCatalog

    ''' <summary>
    ''' The table name is also written into the table element of XmlValidations, so a rename must
    ''' change both.
    ''' </summary>
    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "engDramelinTransaction"
        End Get
    End Property

    ''' <summary>
    ''' This is the column name of the key, and the ID override below reads and writes the
    ''' TransactionID property of the same name.
    ''' </summary>
    Public Overrides ReadOnly Property PrimaryKey() As String
        Get
            Return "TransactionID"
        End Get
    End Property

    Public Overrides ReadOnly Property XmlValidations() As XDocument
        Get
            ' A new document is built on every read, so changes made to a returned XDocument are
            ' not seen by later calls.
            Dim validationsDocument As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            With validationsDocument
                ' Only ModuleID, SyncronizedDate and CreatedOn are marked required. The other
                ' properties get no column entry here.
                .Add(New XElement(XName.Get("validations", ""),
                    New XElement(XName.Get("table", ""), New XAttribute(XName.Get("name", ""), "engDramelinTransaction"),
                                 New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "ModuleID"), New XAttribute(XName.Get("required", ""), "true")),
                                 New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "SyncronizedDate"), New XAttribute(XName.Get("required", ""), "true")),
                                 New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "CreatedOn"), New XAttribute(XName.Get("required", ""), "true")))))
            End With
            Return validationsDocument
        End Get
    End Property

#Region "Properties"
    ''' <summary>
    ''' ID forwards to TransactionID, so both always hold the same value.
    ''' </summary>
    Public Overrides Property ID() As Long
        Get
            Return TransactionID
        End Get
        Set(value As Long)
            TransactionID = value
        End Set
    End Property
    Public Property TransactionID() As Long
    Public Property AltID() As Long
    Public Property ModuleID() As Long
    Public Property SyncronizedDate() As DateTime
    Public Property CreatedOn() As DateTime
    Public Property CreatedBy() As Integer
    ''' <summary>
    ''' DeletedOn is a non-nullable DateTime, so an unset value is DateTime.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public Property DeletedOn() As DateTime
    Public Property DeletedBy() As Integer
    Public Property UserID() As Integer
    Public Property IsSyncronizing() As Boolean
#End Region
End Class
