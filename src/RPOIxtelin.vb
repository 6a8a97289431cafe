Imports DevExpress.XtraReports.UI

''' <summary>
''' The Ixtelin layout that Ixtelin.CreatePrint fills: the header, the supplier and document
''' fields, the detail lines, the totals and tax table, and the footer, in that order.
''' </summary>
Public Class RPOIxtelin
    Inherits XtraReport

    Public lblStoreBrandName As New XRLabel
    Public lblStoreAddress As New XRLabel
    Public lblHeaderVAT As New XRLabel
    Public lblHeaderCST As New XRLabel
    Public lblType As New XRLabel
    Public lblGRecpt As New XRLabel With {.Text = "Goods Receipt"}
    ''' <summary>
    ''' In VB each name in a list declared As New gets its own new instance, so every cell here is a
    ''' separate control.
    ''' </summary>
    Public cellSupAddress, cellSupPhone, cellSupTIN, cellSupRemark As New XRTableCell
    Public cellGRcptNo, cellSupDate, cellLRNo, cellLRDate, cellOrderNo, cellOrderDate As New XRTableCell
    Public cellSNo, cellArticle, cellSizeDetails, cellQty, cellMRP, cellRate, cellAmount As New XRTableCell
    Public lblSubQty As New XRLabel
    Public lblSubAmount As New XRLabel
    Public XrTableCell15 As New XRTableCell With {.Text = "VAT(+)"}
    Public cellCST, cellROD, cellGrandTotal As New XRTableCell
    Public lblRound As New XRLabel With {.Text = "Round Off"}
    Public RowTax, RowBasicAmount, RowTaxValue As New XRTableCell
    ''' <summary>
    ''' Unlike the other tables, which are locals of New and reachable only through their cells,
    ''' tblTax is a field, so outside code can add rows to it.
    ''' </summary>
    Public tblTax As New XRTable
    Public lblAmtinWords As New XRLabel
    Public lblUser As New XRLabel
    Public lblDeclaration As New XRRichText
    Public lblTerms As New XRRichText
    Public lblFooterStoreBrandName As New XRLabel With {.Text = "For "}

    Public Sub New()
        Dim tblSupplier As New XRTable, tblDocument As New XRTable, tblDetail As New XRTable, tblTotals As New XRTable
        tblSupplier.Rows.AddRange({Row(cellSupAddress), Row(cellSupPhone, cellSupTIN), Row(cellSupRemark)})
        tblDocument.Rows.AddRange({Row(cellGRcptNo, cellSupDate), Row(cellLRNo, cellLRDate), Row(cellOrderNo, cellOrderDate)})
        ' The caption row has no bindings, so the viewer writes it once. A row whose cells carry
        ' bindings is written once per data row.
        tblDetail.Rows.Add(Row(Caption("SNo"), Caption("Article"), Caption("Size"), Caption("Qty"), Caption("MRP"), Caption("Rate"), Caption("Amount")))
        tblDetail.Rows.Add(Row(cellSNo, cellArticle, cellSizeDetails, cellQty, cellMRP, cellRate, cellAmount))
        tblTotals.Rows.AddRange({Row(XrTableCell15, cellCST), Row(cellROD), Row(cellGrandTotal)})
        tblTax.Rows.Add(Row(RowTax, RowBasicAmount, RowTaxValue))
        ' The viewer writes controls in this list's order, so moving an entry moves its text on
        ' the page.
        Controls.AddRange({lblStoreBrandName, lblStoreAddress, lblHeaderVAT, lblHeaderCST, lblType, lblGRecpt, tblSupplier, tblDocument, tblDetail,
            lblSubQty, lblSubAmount, lblRound, tblTotals, tblTax, lblAmtinWords, lblUser, lblDeclaration, lblTerms, lblFooterStoreBrandName})
    End Sub

    Private Shared Function Caption(ByVal Text As String) As XRTableCell
        Return New XRTableCell With {.Text = Text}
    End Function

    ''' <summary>
    ''' Cells keep the order they are given, left to right; a call with no cells gives an empty row.
    ''' </summary>
    Private Shared Function Row(ByVal ParamArray Cells() As XRTableCell) As XRTableRow
        Dim TableRow As New XRTableRow
        TableRow.Cells.AddRange(Cells)
        Return TableRow
    End Function
End Class
