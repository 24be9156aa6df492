' The host's part: creates the plug-in as an IInvoicePrint, sets the transaction from the arguments (store code,
' series, number, date, print type, temp-GRN flag, output path), calls CreatePrint and exports the report as text.
Imports DevExpress.XtraReports.UI
Imports Fennoren.Shopaid.Interfaces

Module Program
    Function Main(Args As String()) As Integer
        Dim Print As IInvoicePrint = New Fennoren.Invoice.Transaction.GarroTix
        Print.StoreCode = Args(0)
        Print.TransactionSeries = Args(1)
        Print.TransactionNumber = Args(2)
        Print.TransactionDate = Date.Parse(Args(3))
        Print.Type = Args(4)
        Print.isTempGRN = Boolean.Parse(Args(5))
        Print.FilePath = Args(6)
        Try
            CType(Print.CreatePrint(), XtraReport).ExportToText(Print.FilePath)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function
End Module
