Imports Fennoren.Invoice.Transaction
Imports Fennoren.Shopaid.Interfaces
Imports Xunit

''' <summary>Prints transactions of the seed data (stubs/shopaid.sql) through CreatePrint, as the host does.</summary>
Public Class GarroTixTests

    ''' <summary>
    ''' Sets the properties as the host does, but with no FilePath. CreatePrint's Object result is
    ''' converted to RGarroTix on return.
    ''' </summary>
    Private Shared Function Print(Store As Integer, Series As String, Number As Integer,
                                  Optional Type As String = "Original", Optional Temp As Boolean = False) As RGarroTix
        Dim Plugin As IInvoicePrint = New GarroTix
        Plugin.StoreCode = Store
        Plugin.TransactionSeries = Series
        Plugin.TransactionNumber = Number
        ' The temporary GRN test expects this date back in cellGRNDate as 01-08-2026.
        Plugin.TransactionDate = #8/1/2026#
        Plugin.Type = Type
        Plugin.isTempGRN = Temp
        Return Plugin.CreatePrint()
    End Function

    ''' <summary>
    ''' These are the rows of the table named by DataMember, which ExportToText repeats the detail
    ''' band for.
    ''' </summary>
    Private Shared Function ProductCodes(Report As RGarroTix) As String()
        Return CType(Report.DataSource, DataSet).Tables(Report.DataMember).Rows.Cast(Of DataRow)().
            Select(Function(Row) Row("ProductCode").ToString).ToArray()
    End Function

    <Fact>
    Public Sub PrintsAGoodsReceivedNote()
        Dim Report = Print(1, "GR", 1)
        Assert.Equal("Goods Received Note", Report.xrLabel2.Text)
        Assert.Equal("12 Market Road" & vbCrLf & "Anna Nagar" & vbCrLf & "madurai-625020" & vbCrLf & "Phone : 0452-2530011",
                     Report.lblHeader.Text)
        Assert.Equal({"Harbour Mart", "Deccan Foods", "44 Mill Street", " Coimbatore", " Supp Code  S01", " Phone No   0422-2290100"},
                     {Report.lblsup.Text, Report.lblSupplier.Text, Report.lblSupAddress1.Text, Report.lblSupAddress3.Text,
                      Report.lblSupCode.Text, Report.lblSupPhoneNo.Text})
        Assert.Equal({"0.06", "10.00", "10.00"}, {Report.cellDiffAmt.Text, Report.cellCredits.Text, Report.CellDebits.Text})
        Assert.Equal("Products.ProductCode", Report.CellPCode.DataBindings("Text"))
        Dim Codes = ProductCodes(Report)
        ' Twenty-two rows are bound. The fourth has an empty product code.
        Assert.Equal(22, Codes.Length)
        Assert.Equal({"P100", "P200", "P300", ""}, Codes.Take(4))
        ' The 5% row gives 749.10 × 0.05 = 37.455, which rounds to 37.46, and 749.10 + 37.46 =
        ' 786.56. The 12% row gives 400 × 0.12 = 48 and a total of 448.
        Assert.Equal({"5.00", "749.10", "37.46", "786.56"},
                     {Report.CellTaxRate1.Text, Report.CellPValue1.Text, Report.CellTaxAmt1.Text, Report.CellTotal1.Text})
        Assert.Equal({"12.00", "400.00", "48.00", "448.00"}, Report.TableTaxDetails.Rows(1).Cells.Select(Function(Cell) Cell.Text))
    End Sub

    <Fact>
    Public Sub PrintsMoreTimesInOneProgramThanThePoolHoldsConnections()
        ' 101 prints is one more than Npgsql's default pool maximum of 100. The test passes only
        ' if each print's own connections, such as those opened in Using blocks, go back to the
        ' pool.
        For Count = 1 To 101
            Assert.Equal("Goods Received Note", Print(1, "GR", 1).xrLabel2.Text)
        Next
    End Sub

    <Fact>
    Public Sub AppendsCopyToTheTitleOfACopy()
        ' Type "InvoiceCopy" appends "Copy" to the title with no space.
        Assert.Equal("Goods Received NoteCopy", Print(1, "GR", 1, "InvoiceCopy").xrLabel2.Text)
    End Sub

    <Fact>
    Public Sub PrintsATemporaryGRNFromThePendingTables()
        ' Temp:=True reads the pending tables. cellGRNDate shows series and number, then the date.
        Dim Report = Print(1, "TG", 1, Temp:=True)
        Assert.Equal("TEMP. Goods Received Note", Report.xrLabel2.Text)
        Assert.Equal("TG1 / 01-08-2026", Report.cellGRNDate.Text)
        Assert.Equal("P400", ProductCodes(Report)(0))
    End Sub

    <Fact>
    Public Sub TitlesAPurchaseReturnWithTheStoresOptionOrTheFixedText()
        ' Store 1 takes its title from a store option. Store 2 falls back to the fixed text.
        Assert.Equal("Debit Note", Print(1, "PR", 1).xrLabel2.Text)
        Assert.Equal("Purchase Return", Print(2, "PR", 2).xrLabel2.Text)
    End Sub

    <Fact>
    Public Sub TitlesACancelledGRN()
        Assert.Equal("GRN-Cancelled", Print(1, "GR", 2).xrLabel2.Text)
    End Sub

    <Fact>
    Public Sub FallsBackToTheFixedTitlesAndTheClientsName()
        ' Store 2 gets the fixed titles, the client's name from Setup, and an address of one line
        ' followed by three empty ones.
        Dim Report = Print(2, "GR", 1, "InvoiceCopy")
        Assert.Equal("GRN Copy", Report.xrLabel2.Text)
        Assert.Equal("Harbour Stores Ltd", Report.lblsup.Text)
        Assert.Equal("5 Lake View" & vbCrLf & vbCrLf & vbCrLf, Report.lblHeader.Text)
        Assert.Equal("TEMP. GRN", Print(2, "TG", 1, Temp:=True).xrLabel2.Text)
    End Sub

    <Fact>
    Public Sub PrintsTheMobileWithoutALandlineAndBlanksZeroCreditsAndDebits()
        Dim Report = Print(1, "PR", 1)
        ' A supplier without a landline prints the mobile. Zero credits and debits print as empty
        ' text.
        Assert.Equal(" Phone No   9840012345", Report.lblSupPhoneNo.Text)
        Assert.Equal({"", ""}, {Report.cellCredits.Text, Report.CellDebits.Text})
    End Sub

    <Fact>
    Public Sub ReportsASupplierThatTheProcedureDoesNotKnowWithItsStage()
        Dim Failure = Assert.Throws(Of ApplicationException)(Sub() Print(2, "GR", 9))
        ' The message joins the supplier code, the procedure's name and, after the colon, the
        ' stage with a trailing space, so it is compared exactly.
        Assert.Equal("No supplier with code S99-ssp_GetSupplierDetails4PrintOutErrChk: 9 ", Failure.Message)
    End Sub

End Class
