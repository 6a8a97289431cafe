' Shows a transaction's printout in a report viewer when the page loads. Transaction keys come
' from the posted form, or from the query string when no TransactionNumber is posted. They are
' kept in ViewState, copied onto the print format object returned by
' InvoiceFormatFactory.PlugFormat for PrintFormat, and the report it creates is bound to the
' viewer. Any failure hides the viewer and toolbars and writes the message with a step marker, and
' the connection opened at the start is closed in Finally.
Imports Fennoren.Shopaid.Interfaces
Imports System.Data.SqlClient
Imports Fennoren.Shopaid
Imports DevExpress.XtraReports.UI
Imports Fennoren.Shopaid.Print

Public Class ShowIxtelin
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim invoiceFormats As Interfaces.IInvoicePrint
        Dim myconn As Data.Common.DbConnection
        ' Step marker added to the error output, so the written message shows how far loading got
        ' before it failed.
        Dim errChk As String = ""
        Try
            errChk = "1"
            myconn = Web.Help.Helper.GetConnection
            ' Opens the connection only if it is not already open; Finally closes it either way.
            If myconn.State <> ConnectionState.Open Then myconn.Open()
            ' The form is used only when it has a non-empty TransactionNumber; otherwise all six
            ' keys come from the query string, even if some of them were posted.
            If Request.Form("TransactionNumber") IsNot Nothing AndAlso Request.Form("TransactionNumber") <> "" Then
                ViewState("PrintFormat") = Request.Form("PrintFormat")
                ViewState("TransactionDate") = Request.Form("TransactionDate")
                ViewState("TransactionNumber") = Request.Form("TransactionNumber")
                ViewState("StoreCode") = Request.Form("StoreCode")
                ViewState("TransactionSeries") = Request.Form("TransactionSeries")
                ViewState("Type") = Request.Form("Type")
            Else
                ViewState("PrintFormat") = Request.QueryString("PrintFormat")
                ViewState("TransactionDate") = Request.QueryString("TransactionDate")
                ViewState("TransactionNumber") = Request.QueryString("TransactionNumber")
                ViewState("StoreCode") = Request.QueryString("StoreCode")
                ViewState("TransactionSeries") = Request.QueryString("TransactionSeries")
                ViewState("Type") = Request.QueryString("Type")
            End If
            ' TerminalNumber, FilePath, ImagePath, Mode and isTempGRN are read only from the form.
            ' Missing values default to terminal 1 or an empty string.
            If Request.Form("TerminalNumber") IsNot Nothing Then
                ViewState("TerminalNumber") = Request.Form("TerminalNumber")
            Else
                ViewState("TerminalNumber") = 1
            End If

            If Request.Form("FilePath") IsNot Nothing Then
                ViewState("FilePath") = Request.Form("FilePath")
            Else
                ViewState("FilePath") = ""
            End If

            If Request.Form("ImagePath") IsNot Nothing Then
                ViewState("ImagePath") = Request.Form("ImagePath")
            Else
                ViewState("ImagePath") = ""
            End If

            If Request.Form("Mode") IsNot Nothing Then
                ViewState("Mode") = Request.Form("Mode")
            Else
                ViewState("Mode") = ""
            End If

            ' A posted Type overrides the earlier value. Otherwise the earlier value is kept, and
            ' Nothing becomes an empty string.
            If Request.Form("Type") IsNot Nothing Then
                ViewState("Type") = Request.Form("Type")
            Else
                ViewState("Type") = If(ViewState("Type"), "")
            End If
            If Request.Form("isTempGRN") IsNot Nothing Then
                ViewState("isTempGRN") = Request.Form("isTempGRN")
            Else
                ViewState("isTempGRN") = ""
            End If

            errChk = "3"

            invoiceFormats = InvoiceFormatFactory.PlugFormat(ViewState("PrintFormat"))
            errChk = "4"

            With invoiceFormats
                errChk = "5"
                ' CDate runs here before the assignment, so a missing or unparsable date fails
                ' while the marker still reads "5".
                errChk = "Trandate" & CDate(ViewState("TransactionDate")) & "Trannumber" & CDate(ViewState("TransactionDate"))
                .TransactionDate = CDate(ViewState("TransactionDate"))
                errChk = "5.1"
                ' CInt throws on an empty or non-numeric value, and the Catch below reports it.
                .TransactionNumber = CInt(ViewState("TransactionNumber"))
                errChk = "5.2"
                .TransactionSeries = CStr(ViewState("TransactionSeries"))
                errChk = "5.3"
                .StoreCode = CInt(ViewState("StoreCode"))
                errChk = "5.4"
                .TerminalNumber = CInt(ViewState("TerminalNumber"))
                errChk = "5.5"
                errChk = "6"
                ' An empty isTempGRN means False; any other value must convert with CBool, for
                ' example "True".
                If ViewState("isTempGRN") <> "" Then
                    .isTempGRN = CBool(ViewState("isTempGRN"))
                Else
                    .isTempGRN = False
                End If
                .Mode = CStr(ViewState("Mode"))
                .Type = CStr(ViewState("Type"))
                .FilePath = ViewState("FilePath")
                .ImagePath = ViewState("ImagePath")
                errChk = "7"
                rptViewer.Report = .CreatePrint
            End With
        Catch ex As Exception
            ' On failure only the written message is shown, because the viewer and both toolbars
            ' are hidden.
            rptViewer.Visible = False
            rptToolbar.Visible = False
            Reporttoolbar1.Visible = False
            Response.Write(ex.Message & " OErrChk : " & errChk)
        Finally
            ' myconn is still Nothing if GetConnection threw, so Close is skipped.
            If myconn IsNot Nothing Then
                myconn.Close()
            End If
        End Try
    End Sub

End Class
