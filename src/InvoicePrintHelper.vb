Imports System.Data.Common
Imports Fennoren.Shopaid.Data4Sql

Namespace Global.Fennoren.Web.Util4InvoicePrint
    ''' <summary>
    ''' Reads a purchase transaction's header and tax lines through its procedures as XML: one
    ''' element a row, one attribute a column, empty where null.
    ''' </summary>
    Public Class InvoicePrintHelper
        ''' <summary>
        ''' The two header methods differ only in the procedure they run. Each ParamTable key
        ''' becomes a parameter of the same name.
        ''' </summary>
        Public Shared Function GetInvoiceCopyHeader4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable) As String
            Return GetXml(Con, "ssp_InvoiceCopyHeader4Print", ParamTable, "InvoiceCopy", "InvoiceHeader")
        End Function

        Public Shared Function GetTempInvoiceCopyHeader4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable) As String
            Return GetXml(Con, "ssp_InvoiceCopyTempHeader4Print", ParamTable, "InvoiceCopy", "InvoiceHeader")
        End Function

        ''' <summary>The lines' tax code, tax name, amount and tax, or "No Record Found".</summary>
        Public Shared Function GetInvoiceCopyDetail4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, Optional ByVal DecimalPrecision As Integer = 0) As String
            Return GetXml(Con, "ssp_InvoiceCopyDetail4Print", ParamTable, "InvoiceDetails", "InvoiceDetail")
        End Function

        Public Shared Function GetTempInvoiceCopyDetail4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, Optional ByVal DecimalPrecision As Integer = 0) As String
            Return GetXml(Con, "ssp_InvoiceCopyTempDetail4Print", ParamTable, "InvoiceDetails", "InvoiceDetail")
        End Function

        Private Shared Function GetXml(ByVal Con As DbConnection, ByVal ProcedureName As String, ByVal ParamTable As Hashtable, ByVal RootName As String, ByVal ElementName As String) As String
            Dim Document As New Xml.XmlDocument
            ' Starting from an empty root lets the check after reading spot a result with no rows,
            ' because the root then has no children.
            Document.LoadXml("<" & RootName & "/>")
            Using Cmd As DbCommand = Factory.CreateCommand(Con)
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.CommandText = ProcedureName
                ' Hashtable keys come in no set order, so the parameters are added in no
                ' particular order.
                For Each Key As String In ParamTable.Keys
                    Cmd.Parameters.Add(Factory.CreateParameter(Con, Key, ParamTable(Key)))
                Next
                Using Reader As DbDataReader = Cmd.ExecuteReader()
                    While Reader.Read()
                        Dim Element As Xml.XmlElement = Document.CreateElement(ElementName)
                        For I As Integer = 0 To Reader.FieldCount - 1
                            ' Convert.ToString turns DBNull into an empty string. The invariant
                            ' culture keeps a point as the decimal mark, so a decimal 125.50 is
                            ' written "125.50" on any server. A repeated column name overwrites
                            ' the earlier attribute, and a column name that is not a valid XML
                            ' name makes SetAttribute throw.
                            Element.SetAttribute(Reader.GetName(I), Convert.ToString(Reader.GetValue(I), Globalization.CultureInfo.InvariantCulture))
                        Next
                        Document.DocumentElement.AppendChild(Element)
                    End While
                End Using
            End Using
            ' Callers must test for this marker text before they parse the result as XML.
            If Not Document.DocumentElement.HasChildNodes Then Return "No Record Found"
            Return Document.OuterXml
        End Function
    End Class
End Namespace
