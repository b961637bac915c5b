' Stand-in for the desktop ERP's COM server Doc.clsMain, found by CreateObject through its ProgId.
' It works through the XengineLib engine it is given: RecalcDocument sums a document's lines into
' docDocument (line discount, then tax and retention on the discounted base, as Document.UpdateTotal
' does) and GetUnitPriceWithoutTax takes the tax of the tax type and the discount out of an amount.
Imports System.Runtime.InteropServices

Namespace Doc

    <ProgId("Doc.clsMain")>
    Public Class clsMain
        Public Property XengineLib As Object

        Public Sub Init()
            If XengineLib Is Nothing Then Throw New InvalidOperationException("Asigne XengineLib antes de Init.")
        End Sub

        Public Sub RecalcDocument(documentId As Long)
            Const Base As String = "(UnitPrice * Quantity * (1 - DiscountPerc))"
            XengineLib.DataLayer.ExecuteNonQuery(
                "UPDATE docDocument SET " &
                "SubTotal = COALESCE((SELECT SUM(" & Base & ") FROM docDocumentItem WHERE DocumentID = @p0), 0), " &
                "TotalTax = COALESCE((SELECT SUM(" & Base & " * TaxPerc) FROM docDocumentItem WHERE DocumentID = @p0), 0), " &
                "TotalRetention = COALESCE((SELECT SUM(" & Base & " * RetentionPerc) FROM docDocumentItem WHERE DocumentID = @p0), 0) " &
                "WHERE DocumentID = @p0", documentId)
            XengineLib.DataLayer.ExecuteNonQuery("UPDATE docDocument SET Total = ROUND(SubTotal + TotalTax - TotalRetention, 2) WHERE DocumentID = @p0", documentId)
        End Sub

        Public Function GetUnitPriceWithoutTax(amountWithTax As Double, discountPerc As Double, taxTypeId As Long, quantity As Double, productId As Long, unitSale As String) As Double
            Dim taxPerc As Double = XengineLib.DlookupValue("SUM(TaxPerc)", "engTaxTypeItem", "TaxTypeID=" & taxTypeId) / 100
            If quantity = 0 OrElse discountPerc >= 1 Then Return 0
            Return amountWithTax / (1 + taxPerc) / (1 - discountPerc) / quantity
        End Function
    End Class

End Namespace
