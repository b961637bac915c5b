' Plain data classes with no behavior, grouped under three namespaces: a payload for creating a
' category, a tree of users, their licensed apps and each app's companies, a journal with its
' movements and linked document UUIDs, and a token response. Nothing here validates or fills in
' values, so every rule about required fields or formats lives in the code that builds or reads
' these objects.
Namespace Models.MarketPlace
    Public Class NewCategoryModel
        Property Name As String
        Property Description As String
        ''' <summary>
        ''' An Integer cannot be Nothing, so an unset parent is sent as 0.
        ''' </summary>
        Property ParentCategoryId As Integer
        Property ShowOnHomePage As Boolean
        Property Published As Boolean

    End Class
End Namespace
Namespace Models.CloudPlataform
    Public Class User
        Public Property LicenseId As String
        Public Property Code As String
        Public Property OwnerId As String
        Public Property OwnerFirstName As String
        Public Property OwnerLastName As String
        Public Property OwnerEmail As String
        Public Property OwnerSecondLastName As String
        Public Property IsOwner As Boolean
        ''' <summary>
        ''' No list is created here, so Apps stays Nothing until a caller assigns one.
        ''' </summary>
        Public Property Apps As List(Of App)
    End Class
    Public Class Company
        Public Property InstanceId As String
        Public Property CompanyId As String
        Public Property Name As String
        Public Property IsFavorite As Boolean
        Public Property [Alias] As String
        Public Property Rfc As String
        ''' <summary>
        ''' Typed as Object, so readers must check the runtime type before using it.
        ''' </summary>
        Public Property RoleID As Object
    End Class
    Public Class App
        Public Property ServiceId As String
        Public Property Name As String
        Public Property ExpirationDate As Date
        Public Property IsIntegrated As Boolean
        Public Property IsTrial As Boolean


        Public Property Companies As List(Of Company)
    End Class
End Namespace

Namespace Models.CloudAccounting.POST
    Public Class Journal
        Property Id As String
        Property FiscalYear As Integer
        Property AccountingPeriod As Integer
        Property [Date] As String
        Property JournalEntryTypeCode As Integer
        ''' <summary>
        ''' Nullable, so a journal can be built without a number, while a plain Integer field such
        ''' as Affect falls back to 0.
        ''' </summary>
        Property Number As Long?

        Property Concept As String
        Property SpecialJournalCode As Integer?
        Property Affect As Integer
        Property Adjustment As Integer
        Property Movements As List(Of Movement)
        ''' <summary>
        ''' Documents can be attached to the journal as a whole and to each movement separately.
        ''' </summary>
        Property Documents As List(Of Document)
    End Class
    Public Class Document
        Public Property Uuid As String
    End Class

    Public Class Movement
        Property AccountingCode As String
        Property Type As String
        ''' <summary>
        ''' Double amounts carry binary rounding, so sums of movements may not match exactly.
        ''' </summary>
        Property Import As Double

        Property ForeignCurrencyImport As Double
        Property Reference As String
        Property Concept As String
        Property BussinessSegmentCode As String
        Property SpecialJournalCode As Integer?
        Property Documents As List(Of Document)


    End Class
End Namespace
Namespace Models.CloudAccounting
    Public Class ResponseToken

        Public Property Access_Token As String
        Public Property ID_Token As String
        Public Property Token_Type As String
        ''' <summary>
        ''' Only the lifetimes and this value are numeric, and the code gives no unit for them.
        ''' </summary>
        Public Property Not_Before As Long
        Public Property ID_Token_Expires_In As Long
        Public Property Profile_Info As String
        Public Property Scope As String
        Public Property Refresh_Token As String
        Public Property Refresh_Token_Expires_In As Long


    End Class


End Namespace
