Imports DevExpress.XtraReports.UI

''' <summary>
''' Layout of the GRN and purchase return print that GarroTix fills: the title, the store and supplier blocks and
''' the amounts in the header, one product line in the detail, the totals and the tax table in the footer.
''' </summary>
Public Class RGarroTix
    Inherits XtraReport

    ''' <summary>
    ''' Each field is built with its declaration, so the constructor only places controls.
    ''' ExportToText writes each header label on its own line, in the order of the AddRange below.
    ''' </summary>
    Friend xrLabel2, lblHeader, lblsup, lblStoreDLNumber, lblStoreTIN, lblStoreCst, lblSupplier, lblSupAddress1,
        lblSupAddress2, lblSupAddress3, lblSupCode, lblSupCst, lblSupTin, lblSupDL, lblSupPhoneNo As New XRLabel
    Friend cellInvAmt, cellGRNAmt, cellDiffAmt, cellUser, cellCredits, CellDebits, cellduedate, CellTime, CellInvDate,
        cellGRNDate, cellDiscount, cellPodate As New XRTableCell
    Friend CellRack, CellPCode, CellPName, CellQty, CellPPrice, CellPTax, CellMRP, CellItemCost, CellAmt As New XRTableCell
    Friend CellTotItems, cellTotQty, CellTotAmt As New XRTableCell
    ''' <summary>
    ''' The four tax cells' widths add up to 767, the row width set below. ExportToText pads a cell
    ''' to Width \ 8 characters: 26, 33, 19 and 16 here, and none for the cells without a width.
    ''' </summary>
    Friend CellTaxRate1 As New XRTableCell With {.Width = 208}
    Friend CellPValue1 As New XRTableCell With {.Width = 267}
    Friend CellTaxAmt1 As New XRTableCell With {.Width = 158}
    Friend CellTotal1 As New XRTableCell With {.Width = 134}
    Friend TableTaxDetails As New XRTable

    Public Sub New()
        ' The order of Bands.AddRange sets the output order: header, then the detail once per row
        ' of the DataMember table, then the footer.
        Dim Header As New ReportHeaderBand, Detail As New DetailBand, Footer As New ReportFooterBand
        Header.Controls.AddRange({xrLabel2, lblHeader, lblsup, lblStoreDLNumber, lblStoreTIN, lblStoreCst, lblSupplier,
                                  lblSupAddress1, lblSupAddress2, lblSupAddress3, lblSupCode, lblSupCst, lblSupTin, lblSupDL,
                                  lblSupPhoneNo})
        ' The header table has four rows of three cells, each row read left to right as the cells
        ' are listed.
        Header.Controls.Add(Table(Row(cellInvAmt, cellGRNAmt, cellDiffAmt), Row(cellUser, cellCredits, CellDebits),
                                  Row(cellduedate, CellTime, CellInvDate), Row(cellGRNDate, cellDiscount, cellPodate)))
        Detail.Controls.Add(Table(Row(CellRack, CellPCode, CellPName, CellQty, CellPPrice, CellPTax, CellMRP, CellItemCost, CellAmt)))
        Footer.Controls.Add(Table(Row(CellTotItems, cellTotQty, CellTotAmt)))
        ' The tax table is kept in a field rather than built by Table, since the tests read a
        ' second row, Rows(1), from it after CreatePrint.
        Dim TaxRow = Row(CellTaxRate1, CellPValue1, CellTaxAmt1, CellTotal1)
        TaxRow.Width = 767
        TableTaxDetails.Rows.Add(TaxRow)
        Footer.Controls.Add(TableTaxDetails)
        Bands.AddRange(New Band() {Header, Detail, Footer})
    End Sub

    ''' <summary>
    ''' Row and Table return by assigning to their own names. ParamArray lets callers list the cells
    ''' or rows inline in output order.
    ''' </summary>
    Private Shared Function Row(ParamArray Cells As XRTableCell()) As XRTableRow
        Row = New XRTableRow
        Row.Cells.AddRange(Cells)
    End Function

    Private Shared Function Table(ParamArray Rows As XRTableRow()) As XRTable
        Table = New XRTable
        Table.Rows.AddRange(Rows)
    End Function
End Class
