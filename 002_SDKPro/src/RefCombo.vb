' Describes one row of the engRefCombo table for the KonnectorCatalog base, keyed by ComboID, with
' auto-properties holding the column values. No XML validation document is supplied for this
' table.
Imports ORM

Public Class RefCombo
    Inherits KonnectorCatalog

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "engRefCombo"
        End Get
    End Property
    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "ComboID"
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing instead of an empty document, so no relation or constraint rules are
    ''' declared for this table.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations() As Xml.Linq.XDocument
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' ComboID is already a Long, so both the getter and the setter pass the value through
    ''' unchanged with no narrowing conversion.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return Me.ComboID
        End Get
        Set(value As Long)
            Me.ComboID = value
        End Set
    End Property


    ''' <summary>
    ''' Has the same name as the PrimaryKey string, so the key column and this property match.
    ''' </summary>
    Public Property ComboID As Long
    Public Property CboGroupName As String
    Public Property ItemData As Double
    Public Property ItemValue As String
    Public Property CboOrder As Double
    Public Property ComboCategoryName As String
    Public Property UserEditable As Boolean
    Public Property Custom1 As String
    Public Property Custom2 As String
    Public Property Description As String
    Public Property SecurityLevel As Byte
    Public Property CreatedOn As Date
    Public Property CreatedBy As Long
    Public Property DeletedOn As Date
    Public Property DeletedBy As Long
    Public Property UserID As Long
    Public Property ResIDItemValue As Long
    Public Property VersionSync As Long

    'pais al que pertenece
    Public Property CountryID As Long

    'este es el campo que 
    ' en el API anterior fué el ID anterior y que
    ' se usó para mapear con los IDs del Factory
    Public Property OldResID As Long

    Public Property AccountingCatalogID As Long

End Class
