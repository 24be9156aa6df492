' Stand-in for the host program's libraries, which are not in this repository: only what GarroTix calls. It reads
' the PostgreSQL database of stubs/shopaid.sql, which stands in for the host's SQL Server database.
Imports System.Data.Common
Imports Fennoren.Shopaid.Exceptions
Imports Npgsql

Namespace Shopaid.Interfaces

    Public Interface IInvoicePrint
        Function CreatePrint() As Object
        Property FilePath As String
        Property Mode As String
        Property StoreCode As Integer
        Property TerminalNumber As Integer
        Property TransactionDate As Date
        Property TransactionNumber As Integer
        Property TransactionSeries As String
        Property Type As String
        Property isTempGRN As Boolean
        Property ImagePath As String
    End Interface

End Namespace

Namespace Shopaid.Exceptions

    Public Class IndentInfoNotFoundException
        Inherits Exception
    End Class

    Public Class PendingGRNHeaderNotFoundException
        Inherits Exception
    End Class

End Namespace

Namespace Shopaid.Data4Sql

    ''' <summary>The GRN or purchase return header that the filter, a WHERE clause, selects.</summary>
    Public Class IndentInfo
        Public Property TransID As Integer

        Public Sub New(Filter As String, Con As DbConnection)
            Dim Found = Helper.Command(Con, "SELECT TransID FROM GRNHeader WHERE " & Filter).ExecuteScalar()
            If Found Is Nothing Then Throw New IndentInfoNotFoundException
            TransID = Found
        End Sub
    End Class

    ''' <summary>The pending (temporary) GRN header that the filter, a WHERE clause, selects.</summary>
    Public Class PendingGRNHeader
        Public Property TransID As Integer

        Public Sub New(Filter As String, Con As DbConnection)
            Dim Found = Helper.Command(Con, "SELECT TransID FROM PendingGRNHeader WHERE " & Filter).ExecuteScalar()
            If Found Is Nothing Then Throw New PendingGRNHeaderNotFoundException
            TransID = Found
        End Sub
    End Class

    Public Class Helper

        Private Shared Connection As DbConnection

        ''' <summary>
        ''' The program's one connection, which its callers share as the host's: the first that finds it closed opens it,
        ''' and it stays open.
        ''' </summary>
        Public Shared Function GetConnection() As DbConnection
            If Connection Is Nothing Then Connection = NewConnection()
            Return Connection
        End Function

        ''' <summary>A new connection to the database that SHOPAID_CONNECTION names, by default the local shopaid.</summary>
        Private Shared Function NewConnection() As DbConnection
            Return New NpgsqlConnection(If(Environment.GetEnvironmentVariable("SHOPAID_CONNECTION"),
                                           "Host=localhost;Database=shopaid;Username=postgres;Password=postgres"))
        End Function

        ''' <summary>The store's value of the option, or Nothing where the store has none.</summary>
        Public Shared Function GetOptionValue4ParamKey(ParamKey As String, StoreCode As Integer, Con As DbConnection, Trans As DbTransaction) As Object
            Dim Query = Command(Con, "SELECT OptionValue FROM StoreOption WHERE ParamKey = @ParamKey AND StoreCode = @StoreCode",
                                New Hashtable From {{"ParamKey", ParamKey}, {"StoreCode", StoreCode}})
            Query.Transaction = Trans
            Return Query.ExecuteScalar()
        End Function

        ''' <summary>The text that the stored procedure returns for the one parameter, on a connection of its own.</summary>
        Public Shared Function GetResult4StoredProcedure(ProcedureName As String, Param As Object) As String
            Using Con = NewConnection()
                Con.Open()
                Dim Query = Command(Con, ProcedureName)
                Query.CommandType = CommandType.StoredProcedure
                Query.Parameters.AddWithValue(CStr(Param))
                Return Query.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The Format pattern for the number of decimals that the setup holds.</summary>
        Public Shared Function GetPrecision4Trans() As String
            Return GetPrecision4FormatFnc(Nothing)
        End Function

        ''' <summary>The Format pattern for the precision given, or for the setup's where none is given.</summary>
        Public Shared Function GetPrecision4FormatFnc(Precision As String) As String
            If Precision = "" Then
                Using Con = NewConnection()
                    Con.Open()
                    Precision = Command(Con, "SELECT Decimals FROM Setup").ExecuteScalar()
                End Using
            End If
            Return If(Precision > 0, "0." & New String("0"c, Precision), "0")
        End Function

        Friend Shared Function Command(Con As DbConnection, Sql As String, Optional Values As Hashtable = Nothing) As NpgsqlCommand
            Command = New NpgsqlCommand(Sql, Con)
            If Values IsNot Nothing Then
                For Each Key In Values.Keys
                    Command.Parameters.AddWithValue(Key, Values(Key))
                Next
            End If
        End Function

    End Class

    Public Class Setup

        ''' <summary>The client's (company's) name from the setup.</summary>
        Public Shared Function GetClientName(Con As DbConnection) As String
            Return Helper.Command(Con, "SELECT ClientName FROM Setup").ExecuteScalar()
        End Function

    End Class

End Namespace

Namespace Web.Util4InvoicePrint

    ''' <summary>
    ''' The header or the product lines of the transaction that the keys gDate (yyyy-MM-dd), gSeries, gNumber and
    ''' SCode select, from the GRN tables or the pending GRN tables, as DataSet XML without a schema.
    ''' </summary>
    Public Class InvoicePrintHelper

        Private Const Keys = " WHERE GRNDate = CAST(@gDate AS date) AND GRNSeries = @gSeries AND GRNNumber = @gNumber AND StoreCode = @SCode"

        Private Const Header = "SELECT TransactionValidity AS ""TransactionValidity"", SupplierCode AS ""SupplierCode"", " &
            "NetAmount AS ""NetAmount"", OtherDebits AS ""OtherDebits"", InvoiceAmount AS ""InvoiceAmount"", " &
            "OtherCredits AS ""OtherCredits"", UserName AS ""UserName"", COALESCE(to_char(DueDate, 'DD/MM/YYYY'), '') AS ""DueDate"", " &
            "GRNTime AS ""GRNTime"", to_char(InvoiceDate, 'DD/MM/YYYY') AS ""InvoiceDate"", InvoiceNumber AS ""InvoiceNumber"", " &
            "to_char(GRNDate, 'DD/MM/YYYY') AS ""GRNDate"", GRNSeries AS ""GRNSeries"", GRNNumber AS ""GRNNumber"", " &
            "DiscountPercentage AS ""DiscountPercentage"", DiscountAmount AS ""DiscountAmount"", PONumber AS ""PONumber"", " &
            "COALESCE(to_char(PODate, 'DD/MM/YYYY'), '') AS ""PODate"", TotalItems AS ""TotalItems"", " &
            "TotalQuantity AS ""TotalQuantity"", GrossAmount AS ""GrossAmount"" FROM {0}" & Keys

        Private Const Detail = "SELECT SubLocation AS ""SubLocation"", ProductCode AS ""ProductCode"", ProductName AS ""ProductName"", " &
            "StockReceived AS ""StockReceived"", PurchasePrice AS ""PurchasePrice"", PTax AS ""PTax"", MRP AS ""MRP"", STax AS ""STax"", " &
            "Amount AS ""Amount"", TotalAmount AS ""TotalAmount"", TotalTax AS ""TotalTax"" FROM {0}" & Keys & " ORDER BY LineNumber"

        Public Shared Function GetInvoiceCopyHeader4Print(Con As DbConnection, Hash As Hashtable) As String
            Return Read(Con, Hash, String.Format(Header, "GRNHeader"))
        End Function

        Public Shared Function GetTempInvoiceCopyHeader4Print(Con As DbConnection, Hash As Hashtable) As String
            Return Read(Con, Hash, String.Format(Header, "PendingGRNHeader"))
        End Function

        Public Shared Function GetInvoiceCopyDetail4Print(Con As DbConnection, Hash As Hashtable, N As Integer) As String
            Return Read(Con, Hash, String.Format(Detail, "GRNDetail"))
        End Function

        Public Shared Function GetTempInvoiceCopyDetail4Print(Con As DbConnection, Hash As Hashtable, N As Integer) As String
            Return Read(Con, Hash, String.Format(Detail, "PendingGRNDetail"))
        End Function

        Private Shared Function Read(Con As DbConnection, Hash As Hashtable, Sql As String) As String
            Dim Data As New DataSet
            Call New NpgsqlDataAdapter(Shopaid.Data4Sql.Helper.Command(Con, Sql, Hash)).Fill(Data)
            Return Data.GetXml()
        End Function

    End Class

End Namespace
