' Holds a new product listing as plain settable properties with no validation, and groups its size
' and weight in a separate nested ProductDimensions object.
Namespace Models.MarketPlace

    Public Class NewProductModel

        Public Property AllowComments As Boolean
        Public Property Category As Integer
        Public Property FullDescription As String
        Public Property IsShipping As Boolean
        Public Property IsTaxExempt As Boolean
        Public Property MaxQuantityShoppingCart As Integer
        ''' <summary>
        ''' Nothing here requires this minimum to be at most MaxQuantityShoppingCart.
        ''' </summary>
        Public Property MinQuantityShoppingCart As Integer
        Public Property Name As String
        ''' <summary>
        ''' Double, unlike the Decimal dimensions, stores binary floating-point values.
        ''' </summary>
        Public Property Price As Double
        ''' <summary>
        ''' Stays Nothing until a ProductDimensions instance is assigned.
        ''' </summary>
        Public Property ProductDimensions As ProductDimensions
        Public Property Publish As Boolean
        Public Property ShortDescription As String
        Public Property Sku As String
        Public Property StockQuantity As Integer
        Public Property TaxCategoryId As Integer

    End Class

    Public Class ProductDimensions

        Public Property Height As Decimal
        Public Property Length As Decimal
        Public Property Weight As Decimal
        Public Property Width As Decimal

    End Class
End Namespace
