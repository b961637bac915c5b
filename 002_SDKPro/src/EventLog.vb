''' <summary>
''' Maps event-log rows to table engEventLog with key EventLogID through the KonnectorCatalog base;
''' ID forwards to EventLogID, and XmlValidations builds, on every read, a rule document marking
''' four columns required.
''' </summary>
Public Class EventLog
    Inherits ORM.KonnectorCatalog

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "engEventLog"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "EventLogID"
        End Get
    End Property

    ''' <summary>
    ''' Builds the tree bottom-up: column elements go into the table element, the table into
    ''' validations, and validations into the document; EventLogID and EventID get no rule.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get

            ' The standalone argument is Nothing, so the declaration carries only version and
            ' encoding.
            Dim xmlDoc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            Dim node As XElement
            Dim tableNode As XElement
            Dim columnNode As XElement

            node = New XElement(XName.Get("validations", ""))

            tableNode = New XElement(XName.Get("table", ""))
            tableNode.Add(New XAttribute(XName.Get("name", ""), "engEventLog"))

            ' columnNode is reassigned to a fresh element for each column, so reusing the variable
            ' does not move or alter columns already added.
            columnNode = New XElement(XName.Get("column", ""))
            columnNode.Add(New XAttribute(XName.Get("name", ""), "SourceProcessName"))
            columnNode.Add(New XAttribute(XName.Get("required", ""), "true"))
            tableNode.Add(columnNode)

            columnNode = New XElement(XName.Get("column", ""))
            columnNode.Add(New XAttribute(XName.Get("name", ""), "EventDate"))
            columnNode.Add(New XAttribute(XName.Get("required", ""), "true"))
            tableNode.Add(columnNode)

            columnNode = New XElement(XName.Get("column", ""))
            columnNode.Add(New XAttribute(XName.Get("name", ""), "EventTypeID"))
            columnNode.Add(New XAttribute(XName.Get("required", ""), "true"))
            tableNode.Add(columnNode)

            columnNode = New XElement(XName.Get("column", ""))
            columnNode.Add(New XAttribute(XName.Get("name", ""), "EventDescription"))
            columnNode.Add(New XAttribute(XName.Get("required", ""), "true"))
            tableNode.Add(columnNode)

            node.Add(tableNode)

            xmlDoc.Add(node)
            Return xmlDoc
        End Get
    End Property

    ''' <summary>
    ''' Aliases EventLogID, the column named by PrimaryKey, so setting ID through the base class
    ''' sets the key.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return EventLogID
        End Get
        Set(value As Long)
            EventLogID = value
        End Set
    End Property

    Public Property EventLogID As Long
    Public Property SourceProcessName As String
    Public Property EventID As Long
    Public Property EventDate As Date
    Public Property EventTypeID As Long
    Public Property EventDescription As String

End Class
