' Maps one communication channel of a business entity to the OrgCommunicationChannel table through
' the KonnectorCatalog base. It supplies the table name, the primary key column and an XML
' document of validation rules. Each column sits in a private field behind a plain get/set
' property with no checks, so the declared rules are the only constraints attached to the record
' here. The inherited ID property is routed to CommunicationChannelID, so both names read and
' write the same stored value.
Imports ORM
Imports System.Xml.Linq
Public Class OrgCommunicationChannel
    Inherits KonnectorCatalog

#Region "Properties"

    ''' <summary>
    ''' Backs both CommunicationChannelID and the inherited ID, and stays 0 until one of them is
    ''' assigned.
    ''' </summary>
    Dim _CommunicationChannelID As Long

    Dim _AltID As Long

    Dim _BusinessEntityID As Long

    Dim _ContactID As Long

    Dim _ChannelTypeID As Long

    Dim _ChannelName As String

    Dim _ChannelValue As String

    Dim _IsMainChannel As Boolean

    ''' <summary>
    ''' Holds the Date default value until assigned, and no code here sets it.
    ''' </summary>
    Dim _DeletedOn As Date

    Dim _DeletedBy As Long

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "OrgCommunicationChannel"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "CommunicationChannelID"
        End Get
    End Property

    ''' <summary>
    ''' Declares three kinds of rule: BusinessEntityID must refer to an orgBusinessEntity row,
    ''' ChannelTypeID must equal the ItemData of an engRefCombo row whose CboGroupName is
    ''' CommunicationChannelType, and ChannelName and ChannelValue are required. The XML literal
    ''' builds a new XDocument on every read, so changing a returned copy has no effect on later
    ''' reads.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            Return <?xml version="1.0" encoding="utf-8"?>
                   <validations>
                       <table name="orgCommunicationChannel">
                           <column name="BusinessEntityID">
                               <relation name="orgCC_FK_BusinessEntityID" parent="orgBusinessEntity" parent-column="BusinessEntityID"></relation>
                           </column>
                           <column name="ChannelTypeID">
                               <relation name="FK_ChannelTypeID" parent="engRefCombo" parent-column="ItemData" parent-filter="CboGroupName='CommunicationChannelType'"></relation>
                           </column>
                           <column name="ChannelName" required="true"></column>
                           <column name="ChannelValue" required="true"></column>
                       </table>
                   </validations>

        End Get
    End Property

#End Region


    ''' <summary>
    ''' Forwards to CommunicationChannelID in both directions, so setting ID to 42 makes
    ''' CommunicationChannelID return 42, and the reverse also holds.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return CommunicationChannelID
        End Get
        Set(value As Long)
            CommunicationChannelID = value
        End Set
    End Property

    Public Property CommunicationChannelID As Long
        Get
            Return _CommunicationChannelID
        End Get
        Set(value As Long)
            _CommunicationChannelID = value
        End Set
    End Property

    Public Property AltID As Long
        Get
            Return _AltID
        End Get
        Set(value As Long)
            _AltID = value
        End Set
    End Property

    Public Property BusinessEntityID As Long
        Get
            Return _BusinessEntityID
        End Get
        Set(value As Long)
            _BusinessEntityID = value
        End Set
    End Property

    Public Property ContactID As Long
        Get
            Return _ContactID
        End Get
        Set(value As Long)
            _ContactID = value
        End Set
    End Property

    Public Property ChannelTypeID As Long
        Get
            Return _ChannelTypeID
        End Get
        Set(value As Long)
            _ChannelTypeID = value
        End Set
    End Property

    ''' <summary>
    ''' Assignment does no validation, so Nothing or an empty string is accepted here; only the
    ''' required flag in XmlValidations declares this value mandatory.
    ''' </summary>
    Public Property ChannelName As String
        Get
            Return _ChannelName
        End Get
        Set(value As String)
            _ChannelName = value
        End Set
    End Property

    Public Property ChannelValue As String
        Get
            Return _ChannelValue
        End Get
        Set(value As String)
            _ChannelValue = value
        End Set
    End Property

    Public Property IsMainChannel As Boolean
        Get
            Return _IsMainChannel
        End Get
        Set(value As Boolean)
            _IsMainChannel = value
        End Set
    End Property

    Public Property DeletedOn As Date
        Get
            Return _DeletedOn
        End Get
        Set(value As Date)
            _DeletedOn = value
        End Set
    End Property

    Public Property DeletedBy As Long
        Get
            Return _DeletedBy
        End Get
        Set(value As Long)
            _DeletedBy = value
        End Set
    End Property
End Class
