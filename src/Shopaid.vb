Imports System.Data.Common

Namespace Global.Fennoren.Shopaid.Interfaces
    ''' <summary>A print format: the page sets the transaction's key and asks it for the report.</summary>
    Public Interface IInvoicePrint
        Function CreatePrint() As Object
        Property FilePath() As String
        Property Mode() As String
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property Type() As String
        Property isTempGRN() As Boolean
        Property ImagePath() As String
    End Interface
End Namespace

Namespace Global.Fennoren.Shopaid.Print
    Public Class InvoiceFormatFactory
        ''' <summary>
        ''' Returns a new instance of the print format class of that name in the project's root
        ''' namespace, such as "Ixtelin". An unknown name raises an error that names it.
        ''' </summary>
        Public Shared Function PlugFormat(ByVal FormatName As String) As Interfaces.IInvoicePrint
            Dim FormatType As System.Type = GetType(InvoiceFormatFactory).Assembly.GetType("Fennoren.Invoice.Transaction." & FormatName)
            If FormatType Is Nothing OrElse Not GetType(Interfaces.IInvoicePrint).IsAssignableFrom(FormatType) Then
                Throw New ApplicationException("Print format not found : " & FormatName)
            End If
            Return CType(Activator.CreateInstance(FormatType), Interfaces.IInvoicePrint)
        End Function
    End Class
End Namespace

Namespace Global.Fennoren.Shopaid.Data4Sql
    ''' <summary>Commands and parameters of the connection's own provider.</summary>
    Public Class Factory
        Public Shared Function CreateCommand(ByVal Con As DbConnection) As DbCommand
            Return Con.CreateCommand()
        End Function

        Public Shared Function CreateParameter(ByVal Con As DbConnection, ByVal Name As String, ByVal Value As Object) As DbParameter
            Dim Parameter As DbParameter = Con.CreateCommand().CreateParameter()
            Parameter.ParameterName = Name
            Parameter.Value = Value
            Return Parameter
        End Function

        ''' <summary>The first column of the first row that the query gives, or Nothing.</summary>
        Friend Shared Function ReadValue(ByVal Sql As String, ByVal Con As DbConnection) As Object
            Using Cmd As DbCommand = CreateCommand(Con)
                Cmd.CommandText = Sql
                Return Cmd.ExecuteScalar()
            End Using
        End Function
    End Class
End Namespace

Namespace Global.Fennoren.Shopaid
    ''' <summary>The store row that the filter text selects.</summary>
    Public Class Store
        Public ReadOnly Property Precision As Integer

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Dim Value As Object = Data4Sql.Factory.ReadValue("SELECT Precision FROM Store WHERE " & Filter, Con)
            If Value Is Nothing Then Throw New ApplicationException("Store not found : " & Filter)
            Precision = CInt(Value)
        End Sub
    End Class

    ''' <summary>The GRN header that the filter text selects.</summary>
    Public Class IndentInfo
        Public ReadOnly Property TransID As Integer

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Dim Value As Object = Data4Sql.Factory.ReadValue("SELECT TransID FROM GRNHeader WHERE " & Filter, Con)
            If Value Is Nothing Then Throw New IndentInfoNotFoundException("GRN header not found : " & Filter)
            TransID = CInt(Value)
        End Sub
    End Class

    Public Class IndentInfoNotFoundException
        Inherits ApplicationException

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ''' <summary>The temporary GRN header that the filter text selects.</summary>
    Public Class PendingGRNHeader
        Public ReadOnly Property TransID As Integer

        Public Sub New(ByVal Filter As String, ByVal Con As DbConnection)
            Dim Value As Object = Data4Sql.Factory.ReadValue("SELECT TransID FROM PendingGRNHeader WHERE " & Filter, Con)
            If Value Is Nothing Then Throw New PendingGRNHeaderNotFoundException("Pending GRN header not found : " & Filter)
            TransID = CInt(Value)
        End Sub
    End Class

    Public Class PendingGRNHeaderNotFoundException
        Inherits ApplicationException

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class Setup
        ''' <summary>The client's name from the setup table.</summary>
        Public Shared Function GetClientName(ByVal Con As DbConnection) As String
            Return Convert.ToString(Data4Sql.Factory.ReadValue("SELECT ClientName FROM Setup", Con))
        End Function
    End Class

    Public Class Tax
    End Class

    Public Class Currency
    End Class
End Namespace
