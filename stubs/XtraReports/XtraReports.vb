' Stand-in for the DevExpress XtraReports reporting library, which no registry here serves. It holds only what
' GarroTix, RGarroTix and the example host use; ExportToText writes the report as plain text.
Imports System.Drawing
Imports System.IO
Imports System.Text

Namespace XtraPrinting

    Public Enum TextAlignment
        MiddleRight
    End Enum

    <Flags>
    Public Enum BorderSide
        Left = 1
        Right = 4
        Bottom = 8
    End Enum

End Namespace

Namespace XtraReports.UI

    Public Enum SummaryFunc
        Sum
    End Enum

    Public Enum SummaryRunning
        Group
    End Enum

    Public Class XRSummary
        Public Property Func As SummaryFunc
        Public Property Running As SummaryRunning
        Public Property FormatString As String
    End Class

    ''' <summary>The data member ("Table.Column") that each bound property shows, by property name.</summary>
    Public Class XRBindingCollection
        Inherits Dictionary(Of String, String)

        Public Overloads Sub Add(PropertyName As String, DataSource As Object, DataMember As String)
            MyBase.Add(PropertyName, DataMember)
        End Sub
    End Class

    Public Class XRControl
        Public Property Text As String = ""
        Public Property Font As Font
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property TextAlignment As XtraPrinting.TextAlignment
        Public Property Borders As XtraPrinting.BorderSide
        Public Property BorderColor As Color
        Public ReadOnly Property DataBindings As New XRBindingCollection
    End Class

    Public Class XRLabel
        Inherits XRControl
    End Class

    Public Class XRTableCell
        Inherits XRControl
    End Class

    Public Class XRTableRow
        Inherits XRControl
        Public ReadOnly Property Cells As New List(Of XRTableCell)
    End Class

    Public Class XRTable
        Inherits XRControl
        Public ReadOnly Property Rows As New List(Of XRTableRow)
    End Class

    Public Class Band
        Public ReadOnly Property Controls As New List(Of XRControl)
    End Class

    Public Class ReportHeaderBand
        Inherits Band
    End Class

    Public Class DetailBand
        Inherits Band
    End Class

    Public Class ReportFooterBand
        Inherits Band
    End Class

    Public Class XtraReport
        Public Property DataSource As Object
        Public Property DataMember As String
        Public ReadOnly Property Bands As New List(Of Band)

        ''' <summary>
        ''' Writes the bands in order: each control's text on its line and a table row's cells side by side. The
        ''' detail band is written once for each row of the DataMember table, bound cells showing that row.
        ''' </summary>
        Public Sub ExportToText(Path As String)
            Dim Output As New StringBuilder
            For Each Band In Bands
                If TypeOf Band Is DetailBand Then
                    For Each Row As DataRow In DataSource.Tables(DataMember).Rows
                        Write(Output, Band, Row)
                    Next
                Else
                    Write(Output, Band, Nothing)
                End If
            Next
            File.WriteAllText(Path, Output.ToString)
        End Sub

        Private Shared Sub Write(Output As StringBuilder, Band As Band, Row As DataRow)
            For Each Control In Band.Controls
                If TypeOf Control Is XRTable Then
                    For Each TableRow In CType(Control, XRTable).Rows
                        Output.AppendLine(String.Join(" | ", TableRow.Cells.Select(Function(Cell) TextOf(Cell, Row).PadRight(Cell.Width \ 8))))
                    Next
                Else
                    Output.AppendLine(TextOf(Control, Row))
                End If
            Next
        End Sub

        Private Shared Function TextOf(Control As XRControl, Row As DataRow) As String
            If Row Is Nothing OrElse Not Control.DataBindings.ContainsKey("Text") Then Return Control.Text
            Dim Member = Control.DataBindings("Text")
            Return Row(Member.Substring(Member.LastIndexOf("."c) + 1)).ToString
        End Function
    End Class

End Namespace
