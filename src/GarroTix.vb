' Builds a printable goods-receipt or purchase-return report for one transaction and returns it as
' an XtraReports object. A caller first sets the interface properties (store code, date, series,
' number, print type, temp flag), then calls CreatePrint, which reads them from the shared fields.
' CreatePrint opens a connection and loads the header and line XML through InvoicePrintHelper. It
' looks up the transaction id and fills the title, store and supplier blocks and the amount cells.
' It then binds the product lines, builds a per-tax-rate summary table and pads the lines to a
' fixed count. Any failure along this path is rethrown with a stage marker.
Imports Fennoren.Shopaid.Data4Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Fennoren.Shopaid
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Shopaid.Exceptions
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Drawing
Imports Fennoren.Web.Help
Imports Fennoren.Web.Util4InvoicePrint
Imports DevExpress.XtraReports.UI

''' <summary>
''' A caller sets the properties at the bottom of the class and then calls CreatePrint. The
''' properties only copy values into the Print_ fields, and CreatePrint reads those fields directly.
''' </summary>
Public Class GarroTix
    Implements Fennoren.Shopaid.Interfaces.IInvoicePrint

    ''' <summary>
    ''' CreatePrint reads the store code, date, number, series, type and temp flag. The terminal
    ''' number, file path, mode and image path are stored and returned by their properties and are
    ''' not read anywhere else in this class.
    ''' </summary>
    Dim Print_StoreCode As Integer
    Dim Print_TerminalNumber As Integer
    Dim Print_TransactionDate As Date
    Dim Print_TransactionNumber As Integer
    Dim Print_TransactionSeries As String
    Dim Print_Type As String
    Dim Print_FilePath As String
    Dim Print_Mode As String
    Dim Print_isTempGrn As Boolean
    Dim Print_ImagePath As String
    ''' <summary>
    ''' The connection is taken from Helper in CreatePrint and is shared by the option lookups, the
    ''' print helpers, the transaction-id lookups and Setup.GetClientName.
    ''' </summary>
    Dim Con As DbConnection
    Dim StoreDetails, SupplierDetails As String
    ''' <summary>
    ''' These hold the parsed results of the store and supplier detail procedures. The matching
    ''' nodes point at the single Store and Supplier elements whose attributes fill the header
    ''' labels.
    ''' </summary>
    Dim StoreXML, SupplierXML As XmlDocument
    Dim StoreNode, SupplierNode As XmlNode
    ''' <summary>
    ''' PrecisionText is the format string that Helper derives from PrecisionValue. It formats the
    ''' difference cell and the tax-group amounts.
    ''' </summary>
    Dim PrecisionValue, PrecisionText As String
    Dim SDate As String
    Dim Summary As DevExpress.XtraReports.UI.XRSummary
    ''' <summary>
    ''' Returns the filled report, or throws an ApplicationException carrying the original message
    ''' plus the last ErrChk stage. The report title, header labels and tax rows are set directly on
    ''' controls. The product grid instead comes from data bindings on the detail DataSet, which the
    ''' report reads when it renders.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Shopaid.Interfaces.IInvoicePrint.CreatePrint
        Dim InvoiceCopyHeader As String
        Dim InvoiceCopyDetails As String
        Dim InvDetailDS As DataSet
        Dim grandtot As Double = 0
        Dim DcTaxKey(1) As DataColumn
        Dim drInvTaxes As DataRow
        Dim InvtransDS As DataSet
        Dim ind As Integer
        Dim TransID As Integer
        Dim objResult As Object
        Dim objPurRtn As Object
        Dim rptPrint As RGarroTix
        Dim hash As Hashtable
        Dim sdt As String
        ' ErrChk is a progress marker. It is set to a stage number before each block, and to a
        ' dump of the key values and raw XML just before parsing, so the Catch at the end can say
        ' where the failure happened.
        Dim ErrChk As String
        Try
            ErrChk = 1
            ' The connection is opened only when it is not already open, so a connection handed
            ' back already open by Helper is reused as is.
            Con = Helper.GetConnection
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If
            ' These are per-store overrides for the title text. An empty value makes the title
            ' logic below fall back to the fixed wording for GRN or purchase return.
            objResult = Helper.GetOptionValue4ParamKey("InvoicePrintHeaderMessage1", Print_StoreCode, Con, Nothing)
            objPurRtn = Helper.GetOptionValue4ParamKey("PurchaseReturnPrintHeader", Print_StoreCode, Con, Nothing)
            ErrChk = 2
            rptPrint = New RGarroTix
            hash = New Hashtable()
            ' The same four keys (date as yyyy-MM-dd, series, number, store code) identify the
            ' transaction to both the header and the detail helper calls.
            SDate = Format(Print_TransactionDate, "yyyy-MM-dd")
            hash.Add("gDate", SDate)
            hash.Add("gSeries", Print_TransactionSeries)
            hash.Add("gNumber", Print_TransactionNumber)
            hash.Add("SCode", Print_StoreCode)

            ErrChk = 3
            ' The temp flag switches every source in this method: header XML, detail XML and the
            ' transaction-id lookup each come from the temporary variants when it is True.
            If isTempGRN = False Then
                InvoiceCopyHeader = InvoicePrintHelper.GetInvoiceCopyHeader4Print(Con, hash)
            Else
                InvoiceCopyHeader = InvoicePrintHelper.GetTempInvoiceCopyHeader4Print(Con, hash)
            End If

            ErrChk = 4

            If isTempGRN = False Then
                InvoiceCopyDetails = InvoicePrintHelper.GetInvoiceCopyDetail4Print(Con, hash, 0)
            Else
                InvoiceCopyDetails = InvoicePrintHelper.GetTempInvoiceCopyDetail4Print(Con, hash, 0)
            End If

            ' Quotes in the series are doubled before being placed in the filter text. A not-found
            ' exception is swallowed, which leaves TransID at 0, so none of the title branches
            ' below match and the label keeps its designed text.
            If isTempGRN = False Then
                Try
                    TransID = New IndentInfo("GRNDate='" & Print_TransactionDate & "' And GRNSeries='" & Replace(Print_TransactionSeries, "'", "''") & "' And GRNNumber=" & Print_TransactionNumber & " And StoreCode=" & Print_StoreCode & "", Con).TransID
                Catch ex As IndentInfoNotFoundException
                End Try
            Else
                Try
                    TransID = New PendingGRNHeader("GRNDate='" & Print_TransactionDate & "' And GRNSeries='" & Replace(Print_TransactionSeries, "'", "''") & "' And GRNNumber=" & Print_TransactionNumber & " And StoreCode=" & Print_StoreCode & "", Con).TransID
                Catch ex As PendingGRNHeaderNotFoundException
                End Try
            End If

            Dim sReader As StringReader
            sReader = New StringReader(InvoiceCopyHeader)
            InvtransDS = New DataSet()
            ' Just before parsing, ErrChk is replaced with the transaction keys and both XML
            ' strings, so a malformed document shows up in the wrapped exception message.
            ErrChk = "Storecode" & Print_StoreCode.ToString & "Transactionseries" & Print_TransactionSeries & "TNumber" & Print_TransactionNumber.ToString & "TDate" & Print_TransactionDate.ToString & "HeaderXml" & InvoiceCopyHeader & "DetailsXml" & InvoiceCopyDetails

            ' ReadXml infers the schema from the XML itself. All header values are read later from
            ' the first row of the first table, so the header XML must contain at least one row.
            InvtransDS.ReadXml(sReader)
            sReader = New StringReader(InvoiceCopyDetails)
            InvDetailDS = New DataSet()
            ErrChk = 899
            InvDetailDS.ReadXml(sReader)
            ' The table must be renamed here because the DataMember and every "Products.*" binding
            ' below refer to it by this name.
            InvDetailDS.Tables(0).TableName = "Products"

            ErrChk = 5
            ' The inferred columns hold text, so these expression columns convert TotalAmount and
            ' TotalTax to Double before subtracting. For example, "118" and "18" give a Gross of
            ' 100.
            InvDetailDS.Tables(0).Columns.Add("TotalAmount1", System.Type.GetType("System.Double"), "TotalAmount")
            InvDetailDS.Tables(0).Columns.Add("TotalTax1", System.Type.GetType("System.Double"), "TotalTax")
            InvDetailDS.Tables(0).Columns.Add("Gross", System.Type.GetType("System.Double"), "TotalAmount1-TotalTax1")

            Dim addCust As New StringBuilder
            ' A TransactionValidity of 1 gives the cancelled title and overrides every other title
            ' choice.
            If Val(InvtransDS.Tables(0).Rows(0).Item("TransactionValidity")) = 1 Then
                rptPrint.xrLabel2.Text = "GRN-Cancelled"
            Else
                ' For the "InvoiceCopy" type the word Copy is appended with no space between it
                ' and the configured text. TransID 3 and 37 use the GRN option, with 37 also
                ' prefixed by "TEMP. ", while TransID 4 uses the purchase-return option.
                If Print_Type = "InvoiceCopy" Then
                    If TransID = 3 Then
                        If objResult <> "" Then
                            rptPrint.xrLabel2.Text = objResult & "Copy"
                        Else
                            rptPrint.xrLabel2.Text = "GRN Copy"
                        End If
                    ElseIf TransID = 37 Then
                        If objResult <> "" Then
                            rptPrint.xrLabel2.Text = "TEMP. " & objResult & "Copy"
                        Else
                            rptPrint.xrLabel2.Text = "TEMP. GRN Copy"
                        End If
                    ElseIf TransID = 4 Then
                        If objPurRtn <> "" Then
                            rptPrint.xrLabel2.Text = objPurRtn & "Copy"
                        Else
                            rptPrint.xrLabel2.Text = "Purchase Return Copy"
                        End If
                    End If
                Else
                    If TransID = 3 Then
                        If objResult <> "" Then
                            rptPrint.xrLabel2.Text = objResult
                        Else
                            rptPrint.xrLabel2.Text = "GRN"
                        End If
                    ElseIf TransID = 37 Then
                        If objResult <> "" Then
                            rptPrint.xrLabel2.Text = "TEMP. " & objResult
                        Else
                            rptPrint.xrLabel2.Text = "TEMP. GRN"
                        End If
                    ElseIf TransID = 4 Then
                        If objPurRtn <> "" Then
                            rptPrint.xrLabel2.Text = objPurRtn
                        Else
                            rptPrint.xrLabel2.Text = "Purchase Return"
                        End If
                    End If
                End If
            End If

            ErrChk = 6
            ' The procedure result counts as valid only if it contains the StoreDetails tag.
            ' Otherwise the returned text itself is thrown, tagged with the procedure name.
            StoreDetails = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Print_StoreCode)
            If StoreDetails.Contains("<StoreDetails>") = True Then
                StoreXML = New XmlDocument
                StoreXML.LoadXml(StoreDetails)
            Else
                Throw New ApplicationException(StoreDetails & "-ssp_GetStoreDetails4PrintOut")
            End If
            ' Every attribute read from this node must be present. ItemOf returns Nothing for a
            ' missing one, and reading Value then throws into the outer Catch at the current
            ' stage.
            StoreNode = StoreXML.SelectSingleNode("//StoreDetails/Store")
            ErrChk = 7
            If StoreNode.Attributes.ItemOf("Address1").Value <> "" Then
                addCust.Append(StoreNode.Attributes.ItemOf("Address1").Value)
            End If

            ' The header has three line breaks, so four lines are always produced even when fields
            ' are empty: Address1, Address2, then Address3 + city + pincode, then phone.
            addCust.Append(vbCrLf)
            If StoreNode.Attributes.ItemOf("Address2").Value <> "" Then
                addCust.Append(StoreNode.Attributes.ItemOf("Address2").Value)
            End If
            addCust.Append(vbCrLf)

            If StoreNode.Attributes.ItemOf("Address3").Value <> "" Then
                addCust.Append(StoreNode.Attributes.ItemOf("Address3").Value)
            End If
            ' City is compared as a number. When it is non-zero, the lower-cased CityName follows
            ' Address3 directly with no separator, and Pincode is then appended after a hyphen.
            If StoreNode.Attributes.ItemOf("City").Value <> 0 Then
                addCust.Append(LCase(StoreNode.Attributes.ItemOf("CityName").Value))
            End If
            If StoreNode.Attributes.ItemOf("Pincode").Value <> "" Then
                addCust.Append("-" & StoreNode.Attributes.ItemOf("Pincode").Value)
            End If

            addCust.Append(vbCrLf)
            If StoreNode.Attributes.ItemOf("LandLine").Value <> "" Then
                addCust.Append("Phone : " & StoreNode.Attributes.ItemOf("LandLine").Value)
            End If
            rptPrint.lblHeader.Text = addCust.ToString
            ' When the store has no brand name, the client name from setup is shown instead.
            If StoreNode.Attributes.ItemOf("StoreBrandName").Value <> "" Then
                rptPrint.lblsup.Text = StoreNode.Attributes.ItemOf("StoreBrandName").Value
            Else
                rptPrint.lblsup.Text = Setup.GetClientName(Con)
            End If

            ErrChk = 8

            ' When a registration number is empty, its label is cleared rather than left with its
            ' designed text.
            If StoreNode.Attributes.ItemOf("DLNumber").Value <> "" Then
                rptPrint.lblStoreDLNumber.Text = "DL No    " & StoreNode.Attributes.ItemOf("DLNumber").Value
            Else : rptPrint.lblStoreDLNumber.Text = ""
            End If

            If StoreNode.Attributes.ItemOf("TINNumber").Value <> "" Then
                rptPrint.lblStoreTIN.Text = "TIN No  " & StoreNode.Attributes.ItemOf("TINNumber").Value
            Else : rptPrint.lblStoreTIN.Text = ""
            End If
            If StoreNode.Attributes.ItemOf("CSTNumber").Value <> "" Then
                rptPrint.lblStoreCst.Text = "CST No  " & StoreNode.Attributes.ItemOf("CSTNumber").Value
            Else : rptPrint.lblStoreCst.Text = ""
            End If

            ErrChk = 9

            ' The supplier is looked up by the SupplierCode from the header row. Its result is
            ' validated the same way as the store details.
            SupplierDetails = Helper.GetResult4StoredProcedure("ssp_GetSupplierDetails4PrintOut", InvtransDS.Tables(0).Rows(0).Item("SupplierCode"))
            If SupplierDetails.Contains("<SupplierDetails>") = True Then
                SupplierXML = New XmlDocument
                SupplierXML.LoadXml(SupplierDetails)
            Else
                Throw New ApplicationException(SupplierDetails & "-ssp_GetSupplierDetails4PrintOut")
            End If
            SupplierNode = SupplierXML.SelectSingleNode("//SupplierDetails/Supplier")

            rptPrint.lblSupplier.Text = SupplierNode.Attributes.ItemOf("SupplierName").Value
            If SupplierNode.Attributes.ItemOf("SPAddress1").Value <> String.Empty Then
                rptPrint.lblSupAddress1.Text = SupplierNode.Attributes.ItemOf("SPAddress1").Value
            Else
                rptPrint.lblSupAddress1.Text = ""
            End If
            ErrChk = 10
            If SupplierNode.Attributes.ItemOf("SPAddress2").Value <> String.Empty Then
                rptPrint.lblSupAddress2.Text = SupplierNode.Attributes.ItemOf("SPAddress2").Value
            Else
                rptPrint.lblSupAddress2.Text = ""
            End If
            If SupplierNode.Attributes.ItemOf("SPAddress3").Value <> String.Empty Then
                rptPrint.lblSupAddress3.Text = " " & SupplierNode.Attributes.ItemOf("SPAddress3").Value
            Else
                rptPrint.lblSupAddress3.Text = ""
            End If
            ' The supplier code line is always set, while the other supplier lines are cleared
            ' when their attribute is empty.
            rptPrint.lblSupCode.Text = " Supp Code  " & SupplierNode.Attributes.ItemOf("SupplierCode").Value

            If SupplierNode.Attributes.ItemOf("TDCSTNumber").Value <> "" Then
                rptPrint.lblSupCst.Text = " CST No       " & SupplierNode.Attributes.ItemOf("TDCSTNumber").Value
            Else
                rptPrint.lblSupCst.Text = ""
            End If
            If SupplierNode.Attributes.ItemOf("TDTINNumber").Value <> "" Then
                rptPrint.lblSupTin.Text = " TIN No       " & SupplierNode.Attributes.ItemOf("TDTINNumber").Value
            Else
                rptPrint.lblSupTin.Text = ""
            End If
            If SupplierNode.Attributes.ItemOf("TDDLNumber").Value <> "" Then
                rptPrint.lblSupDL.Text = " DL.No         " & SupplierNode.Attributes.ItemOf("TDDLNumber").Value
            Else
                rptPrint.lblSupDL.Text = ""
            End If
            ErrChk = 11
            ' The landline is preferred and the mobile number is the fallback. If both are empty,
            ' the phone label is cleared.
            If SupplierNode.Attributes.ItemOf("SPLandLine").Value <> "" Then
                rptPrint.lblSupPhoneNo.Text = " Phone No   " & SupplierNode.Attributes.ItemOf("SPLandLine").Value
            Else
                If SupplierNode.Attributes.ItemOf("SPMobile").Value <> "" Then
                    rptPrint.lblSupPhoneNo.Text = " Phone No   " & SupplierNode.Attributes.ItemOf("SPMobile").Value
                Else
                    rptPrint.lblSupPhoneNo.Text = ""

                End If
            End If
            ' The difference is NetAmount plus OtherDebits minus InvoiceAmount and OtherCredits.
            ' For example, 1000 + 20 - 990 - 10 gives 20, which is formatted with PrecisionText.
            grandtot = Val(InvtransDS.Tables(0).Rows(0).Item("NetAmount")) + Val(InvtransDS.Tables(0).Rows(0).Item("OtherDebits")) - Val(InvtransDS.Tables(0).Rows(0).Item("InvoiceAmount")) - Val(InvtransDS.Tables(0).Rows(0).Item("OtherCredits"))
            rptPrint.cellInvAmt.Text = InvtransDS.Tables(0).Rows(0).Item("InvoiceAmount")
            rptPrint.cellGRNAmt.Text = InvtransDS.Tables(0).Rows(0).Item("NetAmount")
            PrecisionText = Helper.GetPrecision4FormatFnc(PrecisionValue)
            rptPrint.cellDiffAmt.Text = Format(grandtot, PrecisionText)
            rptPrint.cellUser.Text = " " & InvtransDS.Tables(0).Rows(0).Item("UserName")
            ' Credits and debits appear only when positive, so a zero or negative value leaves the
            ' cell blank.
            If InvtransDS.Tables(0).Rows(0).Item("OtherCredits") > 0 Then
                rptPrint.cellCredits.Text = InvtransDS.Tables(0).Rows(0).Item("OtherCredits")
            Else
                rptPrint.cellCredits.Text = ""
            End If
            If InvtransDS.Tables(0).Rows(0).Item("OtherDebits") > 0 Then
                rptPrint.CellDebits.Text = InvtransDS.Tables(0).Rows(0).Item("OtherDebits")
            Else
                rptPrint.CellDebits.Text = ""
            End If
            ErrChk = 12
            ' The due date is optional. When it is empty, the cell keeps its designed text.
            ' Otherwise the slash-separated parts are rejoined with hyphens, so a/b/c becomes
            ' a-b-c.
            If InvtransDS.Tables(0).Rows(0).Item("DueDate") <> "" Then

                Dim da() As String = InvtransDS.Tables(0).Rows(0).Item("DueDate").Split("/")
                sdt = da(0) & "-" & da(1) & "-" & da(2)
                rptPrint.cellduedate.Text = " " & sdt
            End If
            rptPrint.CellTime.Text = " " & InvtransDS.Tables(0).Rows(0).Item("GRNTime")
            ' InvoiceDate and GRNDate are split without an emptiness check, so each must contain
            ' at least two slashes. Otherwise the index fails and the exception is wrapped with
            ' the current stage.
            Dim da1() As String = InvtransDS.Tables(0).Rows(0).Item("InvoiceDate").Split("/")
            sdt = da1(0) & "-" & da1(1) & "-" & da1(2)
            rptPrint.CellInvDate.Text = " " & InvtransDS.Tables(0).Rows(0).Item("InvoiceNumber") & " / " & sdt
            ErrChk = 13
            Dim da2() As String = InvtransDS.Tables(0).Rows(0).Item("GRNDate").Split("/")
            sdt = da2(0) & "-" & da2(1) & "-" & da2(2)
            ' The series and number are joined with no separator, followed by the reformatted GRN
            ' date.
            rptPrint.cellGRNDate.Text = InvtransDS.Tables(0).Rows(0).Item("GRNSeries") & InvtransDS.Tables(0).Rows(0).Item("GRNNumber") & " / " & sdt

            ' The discount is shown as "percentage / amount" when either of the two is positive.
            If InvtransDS.Tables(0).Rows(0).Item("DiscountPercentage") > 0 Or InvtransDS.Tables(0).Rows(0).Item("DiscountAmount") > 0 Then
                rptPrint.cellDiscount.Text = InvtransDS.Tables(0).Rows(0).Item("DiscountPercentage") & " / " & InvtransDS.Tables(0).Rows(0).Item("DiscountAmount")
            Else
                rptPrint.cellDiscount.Text = ""
            End If


            ' The PO date is formatted only when a PO number exists, and both go into a single
            ' cell.
            If InvtransDS.Tables(0).Rows(0).Item("PONumber") <> "" Then
                Dim da4() As String = InvtransDS.Tables(0).Rows(0).Item("PODate").Split("/")
                sdt = da4(0) & "-" & da4(1) & "-" & da4(2)
                rptPrint.cellPodate.Text = " " & InvtransDS.Tables(0).Rows(0).Item("PONumber") & "  /  " & sdt
            End If

            ErrChk = 14
            ' The report uses the detail DataSet directly, so the padding rows added at the end of
            ' this method are also rendered.
            rptPrint.DataSource = InvDetailDS
            rptPrint.DataMember = "Products"
            ' The line count is taken before padding and decides how many blank rows are needed.
            Dim DSSchemeCount As Integer = InvDetailDS.Tables(0).Rows.Count

            ' Each product cell is bound through the renamed table. These paths stop working
            ' unless the rename above has already run.
            rptPrint.CellRack.DataBindings.Add("Text", InvDetailDS, "Products.SubLocation")
            rptPrint.CellPCode.DataBindings.Add("Text", InvDetailDS, "Products.ProductCode")
            rptPrint.CellPName.DataBindings.Add("Text", InvDetailDS, "Products.ProductName")
            rptPrint.CellQty.DataBindings.Add("Text", InvDetailDS, "Products.StockReceived")
            ErrChk = 15
            rptPrint.CellPPrice.DataBindings.Add("Text", InvDetailDS, "Products.PurchasePrice")
            rptPrint.CellPTax.DataBindings.Add("Text", InvDetailDS, "Products.PTax")
            rptPrint.CellMRP.DataBindings.Add("Text", InvDetailDS, "Products.MRP")
            rptPrint.CellItemCost.DataBindings.Add("Text", InvDetailDS, "Products.STax")
            rptPrint.CellAmt.DataBindings.Add("Text", InvDetailDS, "Products.Amount")
            ' The totals come from the header row, not from the summed detail lines.
            rptPrint.CellTotItems.Text = InvtransDS.Tables(0).Rows(0).Item("TotalItems")
            rptPrint.cellTotQty.Text = InvtransDS.Tables(0).Rows(0).Item("TotalQuantity")
            rptPrint.CellTotAmt.Text = InvtransDS.Tables(0).Rows(0).Item("GrossAmount")
            ErrChk = 16
            Summary = New DevExpress.XtraReports.UI.XRSummary
            Summary.Func = DevExpress.XtraReports.UI.SummaryFunc.Sum
            Summary.Running = DevExpress.XtraReports.UI.SummaryRunning.Group
            Summary.FormatString = PrecisionText
            ErrChk = 17
            ' TaxDesc is the primary key, so Rows.Find can locate the group for a tax value in one
            ' lookup.
            Dim TaxGrpTbl As New DataTable("TaxTable")
            TaxGrpTbl.Columns.Add(New DataColumn("TaxDesc", System.Type.GetType("System.String")))
            TaxGrpTbl.Columns.Add(New DataColumn("TaxAmt", System.Type.GetType("System.Decimal")))
            TaxGrpTbl.Columns.Add(New DataColumn("GrossAmount", System.Type.GetType("System.Decimal")))
            TaxGrpTbl.Columns.Add(New DataColumn("TotalAmount", System.Type.GetType("System.Decimal")))

            DcTaxKey(0) = TaxGrpTbl.Columns("TaxDesc")

            TaxGrpTbl.PrimaryKey = DcTaxKey
            ' This precision comes from a different Helper call than PrecisionText. It is used
            ' only to format the stored group totals.
            Dim Precision As String = Helper.GetPrecision4Trans()
            ErrChk = 18
            Dim dr As DataRow
            For Each dr In InvDetailDS.Tables(0).Rows
                ' Lines are grouped by their PTax value. For example, two lines at the same rate
                ' with TotalTax 2.5 and 3.0 and Gross 50 and 60 end as TaxAmt 5.5, GrossAmount 110
                ' and TotalAmount 115.5.
                drInvTaxes = TaxGrpTbl.Rows.Find(dr.Item("PTax"))
                If drInvTaxes Is Nothing = False Then

                    drInvTaxes(1) = Val(drInvTaxes(1)) + Val(dr.Item("TotalTax"))
                    drInvTaxes(2) = Val(drInvTaxes(2)) + Val(dr.Item("Gross"))
                    ' The total is recomputed from the running tax and gross sums after each
                    ' addition, not added to incrementally.
                    drInvTaxes(3) = Format(Val(drInvTaxes(1)) + Val(drInvTaxes(2)), Precision)

                Else 'CreateNewRow
                    drInvTaxes = TaxGrpTbl.NewRow
                    drInvTaxes(0) = dr.Item("PTax")
                    drInvTaxes(1) = dr.Item("TotalTax")
                    drInvTaxes(2) = dr.Item("Gross")
                    drInvTaxes(3) = Format(Val(drInvTaxes(1)) + Val(drInvTaxes(2)), Precision)
                    TaxGrpTbl.Rows.Add(drInvTaxes)

                End If
                ' Changes are accepted after each line, so the table ends with no pending row
                ' states.
                TaxGrpTbl.AcceptChanges()
            Next
            ErrChk = 19
            Dim FontStr As String = "Tahoma"
            Dim FontSize As Integer = 8
            Dim TaxRowFont As Font = New Font(FontStr, FontSize, FontStyle.Regular)
            ' The first tax group fills the fixed cells already on the report. Each later group
            ' gets a new row appended to TableTaxDetails.
            For ind = 0 To TaxGrpTbl.Rows.Count - 1
                drInvTaxes = TaxGrpTbl.Rows(ind)
                If ind + 1 = 1 Then
                    rptPrint.CellTaxRate1.Text = drInvTaxes.Item("TaxDesc")
                    If Val(drInvTaxes.Item("TaxAmt")) <> 0 Then
                        rptPrint.CellTaxAmt1.Text = Format(Val(drInvTaxes.Item("TaxAmt")), PrecisionText)

                    Else
                        ' A zero tax amount in the first row is shown as the literal "0.00", not
                        ' through PrecisionText. Added rows format zero with PrecisionText.
                        rptPrint.CellTaxAmt1.Text = "0.00"
                    End If
                    rptPrint.CellTotal1.Text = Format(Val(drInvTaxes.Item("TotalAmount")), PrecisionText)
                    rptPrint.CellPValue1.Text = Format(Val(drInvTaxes.Item("GrossAmount")), PrecisionText)
                Else
                    ' The four cell widths (208 + 267 + 158 + 134) add up to the row width of 767.
                    ' The order is rate, gross, tax, total.
                    Dim tRow As New XRTableRow
                    tRow.Font = TaxRowFont
                    tRow.Height = 25
                    tRow.Width = 767
                    Dim tempcell As New XRTableCell
                    tempcell.Width = 208
                    tempcell.Text = drInvTaxes.Item("TaxDesc")
                    tempcell.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleRight
                    ' Only the first cell gets a left border. The others draw right and bottom
                    ' borders, so adjacent cells share one line.
                    tempcell.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                    tempcell.BorderColor = Color.Black
                    tempcell.Font = TaxRowFont
                    tRow.Cells.Add(tempcell)

                    tempcell = New XRTableCell
                    tempcell.Width = 267
                    tempcell.Font = TaxRowFont
                    tempcell.BorderColor = Color.Black
                    tempcell.Text = Format(Val(drInvTaxes.Item("GrossAmount")), PrecisionText)
                    tempcell.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleRight
                    tempcell.Borders = DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                    tRow.Cells.Add(tempcell)

                    tempcell = New XRTableCell
                    tempcell.Width = 158
                    tempcell.Font = TaxRowFont
                    tempcell.BorderColor = Color.Black
                    tempcell.Text = Format(Val(drInvTaxes.Item("TaxAmt")), PrecisionText)
                    tempcell.Borders = DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                    tempcell.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleRight
                    tRow.Cells.Add(tempcell)

                    tempcell = New XRTableCell
                    tempcell.Width = 134
                    tempcell.Font = TaxRowFont
                    tempcell.BorderColor = Color.Black
                    tempcell.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleRight
                    tempcell.Text = Format(Val(drInvTaxes.Item("TotalAmount")), PrecisionText)
                    tempcell.Borders = DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                    tRow.Cells.Add(tempcell)


                    rptPrint.TableTaxDetails.Rows.Add(tRow)

                End If

            Next

            ErrChk = 20
            ' Blank rows are appended until there are 22 lines. For example, 15 products get 7
            ' empty rows. This runs after the tax grouping, so the blank rows never create a tax
            ' group.
            If DSSchemeCount < 22 Then
                For ind = 1 To 22 - DSSchemeCount
                    Dim drDSscheme As DataRow


                    drDSscheme = InvDetailDS.Tables(0).NewRow
                    InvDetailDS.Tables(0).Rows.Add(drDSscheme)

                Next
            End If

            ErrChk = 21
            Return rptPrint
        Catch ex As Exception
            ' The original message is kept and the stage marker is appended. During parsing, that
            ' marker is the full key and XML dump.
            Throw New ApplicationException(ex.Message & "ErrChk: " & ErrChk & " ")
        End Try
    End Function
    ''' <summary>
    ''' This value, like Mode and ImagePath, is stored for the interface and not read by
    ''' CreatePrint.
    ''' </summary>
    Public Property FilePath() As String Implements Shopaid.Interfaces.IInvoicePrint.FilePath
        Get
            FilePath = Print_FilePath
        End Get
        Set(ByVal Value As String)
            Print_FilePath = Value
        End Set
    End Property

    Public Property Mode() As String Implements Shopaid.Interfaces.IInvoicePrint.Mode
        Get
            Mode = Print_Mode
        End Get
        Set(ByVal Value As String)
            Print_Mode = Value
        End Set
    End Property
    ''' <summary>
    ''' The store code keys the option lookups, the helper hash, the transaction-id filter and the
    ''' store detail procedure.
    ''' </summary>
    Public Property StoreCode() As Integer Implements Shopaid.Interfaces.IInvoicePrint.StoreCode
        Get
            StoreCode = Print_StoreCode
        End Get
        Set(ByVal Value As Integer)
            Print_StoreCode = Value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Shopaid.Interfaces.IInvoicePrint.TerminalNumber
        Get
            TerminalNumber = Print_TerminalNumber
        End Get
        Set(ByVal Value As Integer)
            Print_TerminalNumber = Value
        End Set
    End Property

    Public Property TransactionDate() As Date Implements Shopaid.Interfaces.IInvoicePrint.TransactionDate
        Get
            TransactionDate = Print_TransactionDate
        End Get
        Set(ByVal Value As Date)
            Print_TransactionDate = Value
        End Set
    End Property

    Public Property TransactionNumber() As Integer Implements Shopaid.Interfaces.IInvoicePrint.TransactionNumber
        Get
            TransactionNumber = Print_TransactionNumber
        End Get
        Set(ByVal Value As Integer)
            Print_TransactionNumber = Value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements Shopaid.Interfaces.IInvoicePrint.TransactionSeries
        Get
            TransactionSeries = Print_TransactionSeries
        End Get
        Set(ByVal Value As String)
            Print_TransactionSeries = Value
        End Set
    End Property

    ''' <summary>
    ''' CreatePrint compares this value with "InvoiceCopy" to decide whether "Copy" is added to the
    ''' title. Any other value gives the plain title.
    ''' </summary>
    Public Property Type() As String Implements Shopaid.Interfaces.IInvoicePrint.Type
        Get
            Type = Print_Type
        End Get
        Set(ByVal Value As String)
            Print_Type = Value
        End Set
    End Property
    ''' <summary>
    ''' When True, CreatePrint reads the temporary header and detail data and looks up the id
    ''' through PendingGRNHeader instead of IndentInfo.
    ''' </summary>
    Public Property isTempGRN() As Boolean Implements Shopaid.Interfaces.IInvoicePrint.isTempGRN
        Get
            isTempGRN = Print_isTempGrn
        End Get
        Set(ByVal Value As Boolean)
            Print_isTempGrn = Value
        End Set
    End Property
    Public Property ImagePath() As String Implements Shopaid.Interfaces.IInvoicePrint.ImagePath
        Get
            ImagePath = Print_ImagePath
        End Get
        Set(ByVal Value As String)
            Print_ImagePath = Value
        End Set
    End Property
End Class
