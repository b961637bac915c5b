' The Wopen store's JSON schemas (MarketplaceSchemas), written from their callers in clsMain.

Namespace Global.MarketplaceSchemas.Login
    ''' <summary>
    ''' The only field kept from a login response is the bearer token.
    ''' </summary>
    Public Class LoginResponse
        Public Property TokenBearer As String
    End Class
End Namespace

Namespace Global.MarketplaceSchemas.Category
    Public Class CategoryModel
        Public Property Id As Long
        Public Property Name As String
        Public Property Sku As String
    End Class

    ''' <summary>
    ''' After a category is added, only its new ID is carried back; the name and SKU stay on
    ''' CategoryModel.
    ''' </summary>
    Public Class CategoryAdded
        Public Property CategoryId As Long
    End Class
End Namespace

Namespace Global.MarketplaceSchemas.Product
    Public Class ProductModel
        Public Property Sku As String
        Public Property Name As String
        Public Property ShortDescription As String
        Public Property FullDescription As String
        Public Property Price As Double
        Public Property IsShipping As Boolean
        ''' <summary>
        ''' Dimensions is a nested object, and Categories is a list of references that hold only an
        ''' ID and a name, unlike CategoryModel, which also has a SKU.
        ''' </summary>
        Public Property ProductDimensions As Dimensions
        Public Property Categories As List(Of Categories)
    End Class

    Public Class Dimensions
        Public Property Width As Double
        Public Property Height As Double
        Public Property Length As Double
        Public Property Weight As Double
    End Class

    Public Class Categories
        Public Property Id As Long
        Public Property Name As String
    End Class
End Namespace

Namespace Global.MarketplaceSchemas.Order
    ''' <summary>
    ''' An order is split into three parts: the customer, the order header and a list of product
    ''' lines.
    ''' </summary>
    Public Class OrderModel
        Public Property Id As Long
        Public Property CustomerInfo As OrderCustomerInfo
        Public Property OrderInfo As OrderInfo
        Public Property OrderProducts As List(Of OrderModelProduct)
    End Class

    Public Class OrderCustomerInfo
        Public Property ClientCode As String
        Public Property Fullname As String
        Public Property Rfc As String
        Public Property Street As String
        Public Property ExternalNumber As String
        Public Property InteriorNumber As String
        Public Property Colony As String
        Public Property PostalCode As String
        Public Property Phone As String
        Public Property Email As String
    End Class

    Public Class OrderInfo
        Public Property CfdiUse As String
        Public Property FiscalRegime As String
        Public Property CurrencyCode As String
        ''' <summary>
        ''' The exchange rate is a Double alongside a currency code given as text.
        ''' </summary>
        Public Property CurrencyRate As Double
        Public Property PaymentMethodId As String
        Public Property Created As DateTime
    End Class

    Public Class OrderModelProduct
        Public Property ProductId As Long
        Public Property ProductSku As String
        Public Property ProductName As String
        Public Property ProductShortDescription As String
        Public Property ProductSat As String
        Public Property UnitWeightMeasureSat As String
        ''' <summary>
        ''' The tax rate is kept twice, as a numeric ID and as text.
        ''' </summary>
        Public Property TaxRateId As Integer
        Public Property TaxRate As String
        ''' <summary>
        ''' Quantity, unit price and discount are all Doubles, and no line total is stored, so any
        ''' amount must be computed from these fields.
        ''' </summary>
        Public Property Quantity As Double
        Public Property UnitPrice As Double
        Public Property Discount As Double
    End Class
End Namespace
