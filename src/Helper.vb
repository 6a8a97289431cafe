Imports System.Configuration
Imports System.Data.Common
Imports Fennoren.Shopaid.Data4Sql

Namespace Global.Fennoren.Web.Help
    Public Class Helper
        Private Shared ReadOnly Ones() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
            "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
        Private Shared ReadOnly Tens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}

        ''' <summary>A new, closed connection from Web.config's connection string.</summary>
        Public Shared Function GetConnection() As DbConnection
            Return New Npgsql.NpgsqlConnection(ConfigurationManager.ConnectionStrings("Shopaid").ConnectionString)
        End Function

        ''' <summary>The format text for that many decimals: 2 gives "0.00"; no value gives "0".</summary>
        Public Shared Function GetPrecision4FormatFnc(ByVal Precision As Object) As String
            If Not IsNumeric(Precision) OrElse CInt(Precision) <= 0 Then Return "0"
            Return "0." & New String("0"c, CInt(Precision))
        End Function

        ''' <summary>The number of decimals that reports use, from Web.config.</summary>
        Public Shared Function GetPrecision4Reports() As String
            Return ConfigurationManager.AppSettings("Precision4Reports")
        End Function

        ''' <summary>The store's value of the option, or Nothing when it has none.</summary>
        Public Shared Function GetOptionValue4ParamKey(ByVal ParamKey As String, ByVal StoreCode As Object, ByVal Con As DbConnection, ByVal Trans As DbTransaction) As Object
            Using Cmd As DbCommand = Factory.CreateCommand(Con)
                Cmd.Transaction = Trans
                Cmd.CommandText = "SELECT ParamValue FROM Options WHERE ParamKey = @ParamKey AND StoreCode = @StoreCode"
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "ParamKey", ParamKey))
                Cmd.Parameters.Add(Factory.CreateParameter(Con, "StoreCode", CInt(StoreCode)))
                Dim Value As Object = Cmd.ExecuteScalar()
                If IsDBNull(Value) Then Return Nothing
                Return Value
            End Using
        End Function

        Public Shared Function GetWebSettingsOptionValue(ByVal ParamKey As String, ByVal StoreCode As Object, ByVal Con As DbConnection, ByVal Trans As DbTransaction) As Object
            Return GetOptionValue4ParamKey(ParamKey, StoreCode, Con, Trans)
        End Function

        ''' <summary>
        ''' The format text of report fields, such as "{0:0.00}", for the store's Precision option,
        ''' or for its quantity or cost precision when asked; a key left Nothing takes its usual name.
        ''' </summary>
        Public Shared Function GetPrecision4XtraReports(ByVal Con As DbConnection, ByVal StoreCode As Object, ByVal Trans As DbTransaction, ByVal ForQuantity As Boolean, ByVal QuantityKey As String, ByVal ForCost As Boolean, ByVal CostKey As String) As String
            Dim ParamKey As String = "Precision"
            If ForQuantity Then ParamKey = If(QuantityKey, "Precision4Quantity")
            If ForCost Then ParamKey = If(CostKey, "Precision4Cost")
            Return "{0:" & GetPrecision4FormatFnc(GetOptionValue4ParamKey(ParamKey, StoreCode, Con, Trans)) & "}"
        End Function

        ''' <summary>
        ''' Runs the named procedure with one value on a connection of its own and returns the text
        ''' that it gives, or "No Record Found" when it gives none.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ByVal ProcedureName As String, ByVal Value As Object) As String
            Using Con As DbConnection = GetConnection()
                Con.Open()
                Using Cmd As DbCommand = Factory.CreateCommand(Con)
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandText = ProcedureName
                    Cmd.Parameters.Add(Factory.CreateParameter(Con, "", Value))
                    Dim Result As Object = Cmd.ExecuteScalar()
                    If Result Is Nothing OrElse IsDBNull(Result) Then Return "No Record Found"
                    Return Result.ToString()
                End Using
            End Using
        End Function

        ''' <summary>The amount in English words, in rupees and paise: "Rupees Ten and Fifty Paise Only".</summary>
        Public Shared Function AmountInWords(ByVal Amount As String) As String
            Dim Value As Decimal = CDec(Val(Amount))
            Dim Rupees As Long = CLng(Math.Truncate(Value))
            Dim Paise As Long = CLng(Math.Round((Value - Rupees) * 100))
            Dim Words As String = "Rupees " & If(Rupees = 0, "Zero", NumberInWords(Rupees))
            If Paise > 0 Then Words = Words & " and " & NumberInWords(Paise) & " Paise"
            Return Words & " Only"
        End Function

        Private Shared Function NumberInWords(ByVal Number As Long) As String
            If Number < 20 Then Return Ones(Number)
            If Number < 100 Then Return Trim(Tens(Number \ 10) & " " & Ones(Number Mod 10))
            If Number < 1000 Then Return Trim(Ones(Number \ 100) & " Hundred " & NumberInWords(Number Mod 100))
            If Number < 100000 Then Return Trim(NumberInWords(Number \ 1000) & " Thousand " & NumberInWords(Number Mod 1000))
            If Number < 10000000 Then Return Trim(NumberInWords(Number \ 100000) & " Lakh " & NumberInWords(Number Mod 100000))
            Return Trim(NumberInWords(Number \ 10000000) & " Crore " & NumberInWords(Number Mod 10000000))
        End Function
    End Class
End Namespace
