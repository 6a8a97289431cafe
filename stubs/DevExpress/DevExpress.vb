' Plain stand-in for DevExpress reporting, which is commercial and served by no registry here.
' It holds only the members that the project calls: report controls that keep their text, and a
' viewer that writes a report as plain HTML. No export, paging or styling.
Namespace DevExpress.XtraPrinting
    Public Enum TextAlignment
        ''' <summary>
        ''' Only MiddleCenter exists here, while DevExpress's TextAlignment also has the top,
        ''' bottom, left, right and justify placements.
        ''' </summary>
        MiddleCenter
    End Enum

    <Flags>
    Public Enum BorderSide
        None = 0
        Left = 1
        Top = 2
        Right = 4
        ''' <summary>
        ''' There is no All member here, unlike DevExpress, where BorderSide.All combines the four
        ''' sides.
        ''' </summary>
        Bottom = 8
    End Enum
End Namespace

Namespace DevExpress.XtraReports.UI
    Public Class XRBinding
        Public Property PropertyName As String
        Public Property DataSource As Object
        Public Property DataMember As String
    End Class

    Public Class XRBindingCollection
        Inherits List(Of XRBinding)

        Public Overloads Function Add(ByVal PropertyName As String, ByVal DataSource As Object, ByVal DataMember As String) As XRBinding
            Dim Binding As New XRBinding With {.PropertyName = PropertyName, .DataSource = DataSource, .DataMember = DataMember}
            Add(Binding)
            Return Binding
        End Function
    End Class

    Public Class XRControl
        Public Property Text As String = ""
        Public Property Font As Font
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property BorderColor As Color
        Public Property Borders As XtraPrinting.BorderSide
        Public Property TextAlignment As XtraPrinting.TextAlignment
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

    ''' <summary>Keeps the plain text of the RTF file that it loads.</summary>
    Public Class XRRichText
        Inherits XRControl

        ''' <summary>
        ''' This reduces the file to plain text and drops formatting, fonts and pictures, where
        ''' DevExpress's LoadFile keeps the rich text.
        ''' </summary>
        Public Sub LoadFile(ByVal Path As String)
            Dim Rtf As String = IO.File.ReadAllText(Path)
            Dim Plain As New System.Text.StringBuilder
            Dim Skip As New Stack(Of Boolean)
            Dim Skipping As Boolean = False
            Dim I As Integer = 0
            While I < Rtf.Length
                Dim C As Char = Rtf(I)
                If C = "{"c Then
                    Skip.Push(Skipping)
                ElseIf C = "}"c Then
                    If Skip.Count > 0 Then Skipping = Skip.Pop()
                ElseIf C = "\"c AndAlso I + 1 < Rtf.Length AndAlso "\{}".Contains(Rtf(I + 1)) Then
                    I += 1
                    If Not Skipping Then Plain.Append(Rtf(I))
                ElseIf C = "\"c Then
                    Dim Word = System.Text.RegularExpressions.Regex.Match(Rtf.Substring(I), "^\\([a-z]+|\*|'[0-9a-f]{2})(-?\d+)? ?")
                    Dim Name As String = Word.Groups(1).Value
                    If Name = "par" OrElse Name = "line" Then
                        If Not Skipping Then Plain.AppendLine()
                    ElseIf Name.StartsWith("'") Then
                        If Not Skipping Then Plain.Append(ChrW(Convert.ToInt32(Name.Substring(1), 16)))
                    ElseIf "|*|fonttbl|colortbl|stylesheet|info|pict|".Contains("|" & Name & "|") Then
                        Skipping = True
                    End If
                    I += Math.Max(Word.Length, 1) - 1
                ElseIf Not Skipping AndAlso C <> vbCr AndAlso C <> vbLf Then
                    Plain.Append(C)
                End If
                I += 1
            End While
            Text = Plain.ToString.Trim
        End Sub
    End Class

    ''' <summary>
    ''' This class is empty here; DevExpress's XRSummary carries the running, function and format
    ''' settings of a summary.
    ''' </summary>
    Public Class XRSummary
    End Class

    ''' <summary>A report: its controls in layout order, and the data that bound cells repeat over.</summary>
    Public Class XtraReport
        Public Property DataSource As Object
        Public Property DataMember As String
        Public ReadOnly Property Controls As New List(Of XRControl)
    End Class
End Namespace

Namespace DevExpress.XtraReports.Web
    Public Class ReportToolbar
        Inherits System.Web.UI.Control
    End Class

    ''' <summary>Writes its report as plain HTML: each control's text in layout order, and a table
    ''' row whose cells are bound once for every row of the report's DataMember table.</summary>
    Public Class ReportViewer
        Inherits System.Web.UI.Control

        Public Property Report As UI.XtraReport

        Protected Overrides Sub Render(ByVal Writer As System.Web.UI.HtmlTextWriter)
            If Report Is Nothing Then Return
            Writer.Write("<div class=""report"">")
            For Each Control As UI.XRControl In Report.Controls
                If TypeOf Control Is UI.XRTable Then
                    Writer.Write("<table>")
                    For Each Row As UI.XRTableRow In CType(Control, UI.XRTable).Rows
                        If Row.Cells.Exists(Function(Cell) Cell.DataBindings.Count > 0) Then
                            For Each Line As DataRow In CType(Report.DataSource, DataSet).Tables(Report.DataMember).Rows
                                WriteRow(Writer, Row, Line)
                            Next
                        Else
                            WriteRow(Writer, Row, Nothing)
                        End If
                    Next
                    Writer.Write("</table>")
                Else
                    Writer.Write("<div>" & Encode(Control.Text) & "</div>")
                End If
            Next
            Writer.Write("</div>")
        End Sub

        Private Shared Sub WriteRow(ByVal Writer As System.Web.UI.HtmlTextWriter, ByVal Row As UI.XRTableRow, ByVal Line As DataRow)
            Writer.Write("<tr>")
            For Each Cell As UI.XRTableCell In Row.Cells
                Dim Value As String = Cell.Text
                For Each Binding As UI.XRBinding In Cell.DataBindings
                    Dim Column As String = Binding.DataMember.Substring(Binding.DataMember.LastIndexOf("."c) + 1)
                    If Line.Table.Columns.Contains(Column) Then Value = Convert.ToString(Line(Column))
                Next
                Writer.Write("<td>" & Encode(Value) & "</td>")
            Next
            Writer.Write("</tr>")
        End Sub

        Private Shared Function Encode(ByVal Text As String) As String
            Return System.Web.HttpUtility.HtmlEncode(Text).Replace(vbCrLf, "<br/>")
        End Function
    End Class
End Namespace
