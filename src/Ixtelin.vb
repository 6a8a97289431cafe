' Builds and fills an RPOIxtelin report for one purchase-side transaction (a goods receipt,
' temporary receipt, purchase return or supplier delivery note) and returns it to the caller. The
' caller first sets the store, date, series, number, type and temporary flag through the
' properties, then calls CreatePrint. CreatePrint opens a connection and reads several XML
' sources: the header, the detail lines (from the shared GetInvoiceCopyDetail4Print4Ixtelin), the
' tax-detail lines, and the store, warehouse and supplier details. It writes them into labels,
' binds the detail lines to the report's rows and builds a tax breakup table, closing the
' connection on every path. Option Strict Off is needed because the code compares Object values
' with strings and multiplies string columns, which relies on late binding and implicit
' conversion.
Option Strict Off
Imports System.Drawing
Imports System.Text
Imports Fennoren.Web.Help
Imports Fennoren.Web.Util4InvoicePrint
Imports Fennoren.Shopaid
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Shopaid.Data4Sql

''' <summary>
''' Fills the RPOIxtelin layout for goods receipts, temporary receipts, purchase returns and
''' supplier delivery notes.
''' </summary>
Public Class Ixtelin
    Implements IInvoicePrint
#Region "Declaration"
    ''' <summary>
    ''' Records the stage CreatePrint has reached. The outer catch appends it to the error message,
    ''' so a failure report names the step that was running.
    ''' </summary>
    Dim Errorcheck As String = ""
    ''' <summary>
    ''' The Print_ fields back the public properties. CreatePrint reads the store code, transaction
    ''' date, series, number, type and temporary flag from them.
    ''' </summary>
    Private Print_StoreCode As Integer
    Private Print_TerminalNumber As Integer
    Private Print_TransactionDate As Date
    Private Print_TransactionNumber As Integer
    Private Print_TransactionSeries As String
    Private Print_Type As String
    Private Print_FilePath As String
    Private T As Tax
    Dim Print_Mode As String
    Dim Print_IsPending As Boolean
    Dim Caltotamt As Double = 0
    Private Print_ImagePath As String
    Private Print_isTempGrn As Boolean
    Dim Con As Data.Common.DbConnection
    Dim Cmd As Data.Common.DbCommand
    Dim Amount As Double = 0
    Private Row As DataRow
    Dim ParentFolderName As String
    ''' <summary>
    ''' Tax-detail XML. The tax breakup reads it as DSReport, separately from the bound Detail
    ''' lines.
    ''' </summary>
    Dim DetailPrint As String
    Dim ParamTable As Hashtable
    ''' <summary>
    ''' Holds the warehouse store code from the store's WareHouseCode attribute. It is a field, so
    ''' an empty attribute leaves whatever value this instance already held, which starts at 0.
    ''' </summary>
    Dim WHCode As Integer
    Dim ParamTable1 As Hashtable
    Dim ReqNum As String
    Dim Planname As String
    Dim ReqDate As String
    Dim flag As Integer = 0
    Dim st As System.IO.StringReader
    Dim CR As Currency
    Dim StoreDetails As String
    ''' <summary>
    ''' Header holds the header XML (root InvoiceCopy). Detail holds the line XML built by
    ''' GetInvoiceCopyDetail4Print4Ixtelin (root InvoiceDetails).
    ''' </summary>
    Dim Header, Detail As String
    Dim InvoiceNo As String
    Dim StoreXML As Xml.XmlDocument
    Dim Taxtable As DataTable
    Dim WHXML As Xml.XmlDocument
    Dim WHNode As Xml.XmlNode
    Dim StoreNode As Xml.XmlNode
    Dim SupplierDetails As String
    Dim SupplierXML As Xml.XmlDocument
    Dim SupplierNode As Xml.XmlNode
    Dim WarehouseDetails As String
    Private PrecisionValue As String
    Private PrecisionText As String
    Private PrecisionDataBind As String
    Private Precision4XtraReports As String
    Private Summary As DevExpress.XtraReports.UI.XRSummary
    Private GHB As Boolean
#End Region
    ''' <summary>
    ''' Returns the filled RPOIxtelin report. Any exception is rethrown as an ApplicationException
    ''' whose message ends with the Errorcheck stage, and the connection is closed in Finally
    ''' whatever the outcome.
    ''' </summary>
    Public Function CreatePrint() As Object Implements IInvoicePrint.CreatePrint
        Dim DSReport As DataSet
        Dim DSHeader, DSDetail As DataSet
        Dim ReportTitle As Object
        Dim GRNTransid As Integer
        Dim PrecisionText1, PrecisionText2, PrecisionText3 As String
        Dim ReportHeading As Object
        Dim rep As RPOIxtelin
        Dim str As StringBuilder = Nothing
        Dim store As Store
        Dim invoiceDateStr As String
        Dim Precision4FormatTextFlg As String
        ' This starting value is replaced by the store's precision pattern before the Amount
        ' column is formatted with it.
        Precision4FormatTextFlg = "1"
        Try
            'Connection
            Errorcheck = "Connection"
            Con = Helper.GetConnection()
            ' The helper may hand back a connection that is already open, so Open is called only
            ' when needed. The Finally block closes it in either case.
            If Con.State <> ConnectionState.Open Then
                Con.Open()
            End If
            '------------------------------------------------------------------------------------------------------
            ''------------------------------------------------------------------------------------------------------
            Errorcheck = "Ixtelin Precision Values"
            PrecisionText = Web.Help.Helper.GetPrecision4FormatFnc(2)
            PrecisionValue = Web.Help.Helper.GetPrecision4Reports()
            PrecisionDataBind = Web.Help.Helper.GetPrecision4FormatFnc(Web.Help.Helper.GetOptionValue4ParamKey("Precision", Print_StoreCode, Con, Nothing))
            ' PrecisionText1 comes from the store's Precision option and formats the basic amount
            ' and tax value in every tax breakup row.
            PrecisionText1 = Web.Help.Helper.GetPrecision4FormatFnc(Web.Help.Helper.GetOptionValue4ParamKey("Precision", Print_StoreCode, Con, Nothing))
            PrecisionText2 = Web.Help.Helper.GetPrecision4FormatFnc(Web.Help.Helper.GetOptionValue4ParamKey("Precision4Quantity", Print_StoreCode, Con, Nothing))
            PrecisionText3 = Web.Help.Helper.GetPrecision4FormatFnc(Web.Help.Helper.GetWebSettingsOptionValue("Precision4Cost", Print_StoreCode, Con, Nothing))
            Precision4XtraReports = Web.Help.Helper.GetPrecision4XtraReports(Con, Print_StoreCode, Nothing, False, Nothing, False, Nothing)
            store = New Store("StoreCode=" & Print_StoreCode, Con)
            rep = New RPOIxtelin
            ' The pattern built from the store's own precision formats the per-line Amount
            ' (quantity times purchase price).
            Precision4FormatTextFlg = Web.Help.Helper.GetPrecision4FormatFnc(store.Precision)
            Errorcheck = "Ixtelin BillPrintHelper"
            ' Both values are Objects taken from store options. Later "<>" tests on them run
            ' through late binding. ReportTitle serves as the base text that the transaction type
            ' and copy status then modify.
            ReportTitle = Web.Help.Helper.GetOptionValue4ParamKey("InvoicePrintHeaderMessage1", Print_StoreCode, Con, Nothing)
            ReportHeading = Web.Help.Helper.GetOptionValue4ParamKey("PurchaseReturnPrintHeader", Print_StoreCode, Con, Nothing)
            Errorcheck = "Ixtelin ParamTable"
            ' These four keys identify the transaction to each helper. The table is rebuilt before
            ' each call so that each call gets only the keys meant for it.
            ParamTable = New Hashtable
            ParamTable.Add("gDate", Print_TransactionDate)
            ParamTable.Add("SCode", Print_StoreCode)
            ParamTable.Add("gSeries", Print_TransactionSeries)
            ParamTable.Add("gNumber", Print_TransactionNumber)
            ' The printed receipt number joins series and number directly, so series "GR" and
            ' number 45 give "GR45".
            InvoiceNo = Print_TransactionSeries & Print_TransactionNumber
            Errorcheck = "Ixtelin Header"
            If Print_isTempGrn = True Then
                Header = InvoicePrintHelper.GetTempInvoiceCopyHeader4Print(Con, ParamTable)
            Else
                Header = InvoicePrintHelper.GetInvoiceCopyHeader4Print(Con, ParamTable)
            End If
            Errorcheck = "Ixtelin Detail"
            ParamTable = New Hashtable
            ParamTable.Add("gDate", Print_TransactionDate)
            ParamTable.Add("SCode", Print_StoreCode)
            ParamTable.Add("gSeries", Print_TransactionSeries)
            ParamTable.Add("gNumber", Print_TransactionNumber)
            ' GetInvoiceCopyDetail4Print4Ixtelin turns every key into a stored-procedure parameter
            ' of the same name, so this adds a Mode parameter to the detail call only.
            ParamTable.Add("Mode", "1")
            If Print_isTempGrn = True Then
                ' The flag passed on decides, inside the method, whether the temporary or the
                ' regular detail procedure runs.
                Detail = GetInvoiceCopyDetail4Print4Ixtelin(Con, ParamTable, Print_isTempGrn)
            Else
                Detail = GetInvoiceCopyDetail4Print4Ixtelin(Con, ParamTable, Print_isTempGrn)
            End If
            ' Rebuilt without Mode, so the tax-detail helper receives just the date, store, series
            ' and number.
            ParamTable = New Hashtable
            ParamTable.Add("gDate", Print_TransactionDate)
            ParamTable.Add("SCode", Print_StoreCode)
            ParamTable.Add("gSeries", Print_TransactionSeries)
            ParamTable.Add("gNumber", Print_TransactionNumber)
            If Print_isTempGrn = True Then
                DetailPrint = InvoicePrintHelper.GetTempInvoiceCopyDetail4Print(Con, ParamTable, 0)
            Else
                DetailPrint = InvoicePrintHelper.GetInvoiceCopyDetail4Print(Con, ParamTable, 0)
            End If
            Errorcheck = "Ixtelin m_TransID"
            If Print_isTempGrn = False Then
                Try
                    ' The series has its single quotes doubled so that it stays inside the SQL
                    ' string literal. If no record is found, the exception is swallowed and
                    ' printing goes on with GRNTransid left as it was.
                    GRNTransid = (New IndentInfo("GRNDate='" & Print_TransactionDate & "' And GRNSeries='" & Replace(Print_TransactionSeries, "'", "''") & "' And GRNNumber=" & Print_TransactionNumber & " And StoreCode=" & Print_StoreCode & "", Con)).TransID
                Catch ex As IndentInfoNotFoundException
                End Try
            Else
                Try
                    GRNTransid = (New PendingGRNHeader("GRNDate='" & Print_TransactionDate & "' And GRNSeries='" & Replace(Print_TransactionSeries, "'", "''") & "' And GRNNumber=" & Print_TransactionNumber & " And StoreCode=" & Print_StoreCode & "", Con)).TransID
                Catch ex As PendingGRNHeaderNotFoundException
                End Try
            End If
            Errorcheck = "Ixtelin HeaderDS"
            ' Only text containing the expected root tag is parsed. Otherwise DSHeader stays
            ' Nothing, the first later read of it throws, and the outer catch reports the stage
            ' reached.
            If Header IsNot Nothing AndAlso Header.Contains("<InvoiceCopy>") Then
                st = New System.IO.StringReader(Header)
                DSHeader = New DataSet
                DSHeader.ReadXml(st)
            End If
            Errorcheck = "Ixtelin DetailDs"

            If Detail IsNot Nothing AndAlso Detail.Contains("<InvoiceDetails>") Then
                st = New System.IO.StringReader(Detail)
                DSDetail = New DataSet
                DSDetail.ReadXml(st)
                ' The table is renamed Products because the report's DataMember and every binding
                ' path ("Products.Quantity" and so on) use that name.
                DSDetail.Tables(0).TableName = "Products"
            End If

            If DetailPrint IsNot Nothing AndAlso DetailPrint.Contains("<InvoiceDetails>") Then
                st = New System.IO.StringReader(DetailPrint)
                DSReport = New DataSet
                DSReport.ReadXml(st)
                ' Renamed as well, so the tax breakup loop reads the tax-detail lines from
                ' Tables(0).
                DSReport.Tables(0).TableName = "Products"
            End If
            Errorcheck = "Ixtelin SupplierNode"
            Dim rowindex As Integer
            ' Adds a per-line Amount because the detail XML carries only quantity and price. For
            ' example, Quantity "2" and PurchasePrice "150.5" multiply to 301, which is then
            ' formatted with the store precision pattern.
            DSDetail.Tables(0).Columns.Add("Amount", GetType(Decimal))
            DSDetail.AcceptChanges()
            For rowindex = 0 To DSDetail.Tables(0).Rows.Count - 1
                DSDetail.Tables(0).Rows(rowindex).Item("Amount") = Format(DSDetail.Tables(0).Rows(rowindex).Item("Quantity") * DSDetail.Tables(0).Rows(rowindex).Item("PurchasePrice"), Precision4FormatTextFlg)
            Next
            DSDetail.AcceptChanges()
            SupplierDetails = ""
            '*******************************************************************************************************************************
            If DSHeader.Tables(0).Rows.Count > 0 AndAlso DSHeader.Tables(0).Rows(0).Item("SupplierCode") <> "" Then
                SupplierDetails = Web.Help.Helper.GetResult4StoredProcedure("ssp_GetSupplierDetails4PrintOut", DSHeader.Tables(0).Rows(0).Item("SupplierCode"))
                If SupplierDetails.Contains("<SupplierDetails>") Then
                    SupplierXML = New Xml.XmlDocument
                    SupplierXML.LoadXml(SupplierDetails)
                Else
                    ' The procedure returns its own message text when it does not produce the XML.
                    ' That text is thrown together with the procedure name so the cause can be
                    ' seen.
                    Throw New ApplicationException(SupplierDetails & "-" & "ssp_GetSupplierDetails4PrintOut")
                End If
                SupplierNode = SupplierXML.SelectSingleNode("//SupplierDetails/Supplier")
            End If
            '*******************************************************************************************************************************
            Errorcheck = "Ixtelin StoreXML"
            StoreDetails = Web.Help.Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Print_StoreCode)

            If StoreDetails.Contains("<StoreDetails>") Then
                StoreXML = New Xml.XmlDocument
                StoreXML.LoadXml(StoreDetails)
            Else
                Throw New ApplicationException(StoreDetails & "-" & "ssp_GetStoreDetails4PrintOut")
            End If

            Errorcheck = "Ixtelin StoreNode"
            StoreNode = StoreXML.SelectSingleNode("//StoreDetails/Store")
            ' The attribute text is converted to an Integer implicitly, and only when it is not
            ' empty.
            If StoreNode.Attributes("WareHouseCode").Value <> "" Then
                WHCode = StoreNode.Attributes("WareHouseCode").Value
            End If

            ' When WHCode is 0 the store has no warehouse of its own, and the store's details
            ' stand for it.
            If WHCode <> 0 Then
                WarehouseDetails = Web.Help.Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", WHCode)
            Else
                WarehouseDetails = StoreDetails
            End If
            If WarehouseDetails.Contains("<StoreDetails>") Then
                WHXML = New Xml.XmlDocument
                WHXML.LoadXml(WarehouseDetails)
            Else
                Throw New ApplicationException(WarehouseDetails & "-" & "ssp_GetStoreDetails4PrintOut For Warehouse")
            End If
            WHNode = WHXML.SelectSingleNode("//StoreDetails/Store")

            Errorcheck = "Ixtelin TDate"
            ' The date is taken as the text stored in the header row and shown as it stands in
            ' cellSupDate.
            invoiceDateStr = DSHeader.Tables(0).Rows(0).Item("GRNDate")
            Errorcheck = "Ixtelin Type"
            ' The header's TransID now decides which title branch applies, replacing the value
            ' found by the earlier record lookup.
            GRNTransid = CInt(DSHeader.Tables(0).Rows(0).Item("TransID"))
            '--------------

            If Val(DSHeader.Tables(0).Rows(0).Item("TransactionValidity")) = 1 Then
                ReportTitle = ReportTitle & " - Cancelled"
            ElseIf Print_Type.Contains("Copy") Then
                If GRNTransid = 3 Then
                    If ReportTitle <> "" Then
                        ReportTitle = ReportTitle & " Copy"
                    Else
                        ReportTitle = "GRN Copy"
                    End If
                ElseIf GRNTransid = 37 Then
                    If ReportTitle <> "" Then
                        ReportTitle = "TEMP. " & ReportTitle & " Copy"
                    Else
                        ReportTitle = "TEMP. GRN Copy"
                    End If
                ElseIf GRNTransid = 4 Then
                    ' Purchase returns (TransID 4) use the separate PurchaseReturnPrintHeader
                    ' option in upper case. For example, "Return Note" becomes "RETURN NOTE COPY".
                    ' The receipt label is also switched to "Debit Note".
                    If ReportHeading <> "" Then
                        ReportTitle = ReportHeading.ToString.ToUpper & " COPY"
                    Else
                        ReportTitle = "PURCHASE RETURN COPY"
                    End If
                    rep.lblGRecpt.Text = "Debit Note"
                ElseIf GRNTransid = 19 Then
                    If ReportTitle <> "" Then
                        ReportTitle = ReportTitle & " Copy"
                    Else
                        ReportTitle = "SUPPLIER DC COPY"
                    End If
                ElseIf GRNTransid = 67 Then
                    If ReportTitle <> "" Then
                        ReportTitle = ReportTitle & " Copy"
                    Else
                        ReportTitle = "SUPPLIER DC RETURN COPY"
                    End If
                End If

            Else
                ' For an original print, a non-empty title option is kept as it is for TransID 3,
                ' 19 and 67, and gets the "TEMP. " prefix for 37. A TransID outside these five
                ' leaves the option text unchanged.
                If GRNTransid = 3 Then
                    If ReportTitle <> "" Then
                        ReportTitle = ReportTitle
                    Else
                        ReportTitle = "GRN"
                    End If
                ElseIf GRNTransid = 37 Then
                    If ReportTitle <> "" Then
                        ReportTitle = "TEMP. " & ReportTitle
                    Else
                        ReportTitle = "TEMP. GRN"
                    End If
                ElseIf GRNTransid = 4 Then
                    If ReportHeading <> "" Then
                        ReportTitle = ReportHeading.ToString.ToUpper()
                    Else
                        ReportTitle = "PURCHASE RETURN"
                    End If
                    ' Only an original purchase return also relabels the round-off cell as "CR/DR
                    ' NOTE". The copy branch leaves it as designed.
                    rep.lblGRecpt.Text = "Debit Note"
                    rep.lblRound.Text = "CR/DR NOTE"
                ElseIf GRNTransid = 19 Then
                    If ReportTitle <> "" Then
                        ReportTitle = ReportTitle
                    Else
                        ReportTitle = "SUPPLIER DC"
                    End If
                ElseIf GRNTransid = 67 Then
                    If ReportTitle <> "" Then
                        ReportTitle = ReportTitle
                    Else
                        ReportTitle = "SUPPLIER DC RETURN"
                    End If
                End If
            End If
            Errorcheck = "ReportHeader"
            ' When no option value or branch has produced a title, the Type property text is shown
            ' instead.
            If ReportTitle <> "" Then
                rep.lblType.Text = ReportTitle
            Else
                rep.lblType.Text = Type
            End If

            '*******************************************************************
            Errorcheck = "StoreBrandName"
            rep.lblStoreBrandName.Text = StoreNode.Attributes("StoreBrandName").Value
            str = New StringBuilder
            Errorcheck = "Ixtelin StoreDetails"
            ' Each address part is added only when present, each followed by a comma, and a line
            ' break comes after Address2. City and pincode are joined by " - " only when both are
            ' set. For example, Address1 "A", CityName "C" and Pincode "P" give "A,C - P".
            If StoreNode.Attributes("Address1").Value <> "" Then
                str.Append(StoreNode.Attributes("Address1").Value & ",")
            End If
            If StoreNode.Attributes("Address2").Value <> "" Then
                str.Append(StoreNode.Attributes("Address2").Value & ",")
                str.Append(vbNewLine)
            End If
            If StoreNode.Attributes("Address3").Value <> "" Then
                str.Append(StoreNode.Attributes("Address3").Value & ",")
            End If
            If StoreNode.Attributes("CityName").Value <> "" And StoreNode.Attributes("Pincode").Value <> "" Then
                str.Append(StoreNode.Attributes("CityName").Value & " - " & StoreNode.Attributes("Pincode").Value)
            Else
                str.Append(StoreNode.Attributes("CityName").Value)
            End If
            If StoreNode.Attributes("LandLine").Value <> "" Then
                str.Append(",Phone : " & StoreNode.Attributes("LandLine").Value)
            End If
            If StoreNode.Attributes("Email").Value <> "" Then
                str.Append(",Email :" & StoreNode.Attributes("Email").Value & ",")
            End If
            rep.lblStoreAddress.Text = str.ToString
            '*******************************************************************
            str = New StringBuilder
            ' The tax numbers are written only when present, so an empty attribute leaves the
            ' designed label text in place.
            If StoreNode.Attributes("TINNumber").Value <> "" Then
                rep.lblHeaderVAT.Text = StoreNode.Attributes("TINNumber").Value
            End If
            If StoreNode.Attributes("CSTNumber").Value <> "" Then
                rep.lblHeaderCST.Text = StoreNode.Attributes("CSTNumber").Value
            End If

            Errorcheck = "Ixtelin WarehouseDetails"
            ''''----------------------------------------------------------------------
            str = New StringBuilder
            If WHNode.Attributes("Address1").Value <> "" Then
                str.Append(WHNode.Attributes("Address1").Value & ",")
            End If
            If WHNode.Attributes("Address2").Value <> "" Then
                str.Append(WHNode.Attributes("Address2").Value & ",")
                str.Append(vbNewLine)
            End If
            If WHNode.Attributes("Address3").Value <> "" Then
                str.Append(WHNode.Attributes("Address3").Value & ",")
            End If
            If WHNode.Attributes("CityName").Value <> "" And WHNode.Attributes("Pincode").Value <> "" Then
                str.Append(WHNode.Attributes("CityName").Value & " - " & WHNode.Attributes("Pincode").Value)
            Else
                str.Append(WHNode.Attributes("CityName").Value)
            End If
            If WHNode.Attributes("LandLine").Value <> "" Then
                str.Append(",Phone : " & WHNode.Attributes("LandLine").Value)
            End If
            If WHNode.Attributes("Email").Value <> "" Then
                str.Append(",Email :" & WHNode.Attributes("Email").Value & ",")
            End If
            ''''----------------------------------------------------------------------
            Errorcheck = "Ixtelin SupplierDetails"
            ' A header with no supplier code leaves the supplier block as designed.
            If SupplierDetails <> "" Then
                SupplierNode = SupplierXML.SelectSingleNode("//SupplierDetails/Supplier")
                str = New StringBuilder
                ' The supplier name sits on its own line, followed by the address parts. When both
                ' city and pincode exist, the block ends with "City - Pin.". Otherwise it ends
                ' with the city alone.
                If SupplierNode.Attributes("SupplierName").Value <> "" Then
                    str.Append(SupplierNode.Attributes("SupplierName").Value & "," & vbNewLine)
                End If
                If SupplierNode.Attributes("SPAddress1").Value <> "" Then
                    str.Append(SupplierNode.Attributes("SPAddress1").Value & ",")
                End If
                If SupplierNode.Attributes("SPAddress2").Value <> "" Then
                    str.Append(SupplierNode.Attributes("SPAddress2").Value & ",")
                End If
                If SupplierNode.Attributes("SPAddress3").Value <> "" Then
                    str.Append(SupplierNode.Attributes("SPAddress3").Value & ",")
                End If
                If SupplierNode.Attributes("SPCityName").Value <> "" And SupplierNode.Attributes("SPPinCode").Value <> "" Then
                    str.Append(SupplierNode.Attributes("SPCityName").Value & " - " & SupplierNode.Attributes("SPPinCode").Value & ".")
                Else
                    str.Append(SupplierNode.Attributes("SPCityName").Value)
                End If
                rep.cellSupAddress.Text = str.ToString
                ' The phone and tax number cells are set only when the attributes are non-empty,
                ' keeping the designed text otherwise.
                If SupplierNode.Attributes("SPMobile").Value <> "" Then
                    rep.cellSupPhone.Text = SupplierNode.Attributes("SPMobile").Value
                End If
                If SupplierNode.Attributes("TDTINNumber").Value <> "" Then
                    rep.cellSupTIN.Text = SupplierNode.Attributes("TDTINNumber").Value
                End If
            End If
            ' The lorry receipt and purchase order fields are copied only when non-empty, so blank
            ' header values leave the designed cells unchanged.
            If DSHeader.Tables(0).Rows(0).Item("LRNumber") <> "" Then
                rep.cellLRNo.Text = DSHeader.Tables(0).Rows(0).Item("LRNumber")
            End If
            If DSHeader.Tables(0).Rows(0).Item("LRDate") <> "" Then
                rep.cellLRDate.Text = DSHeader.Tables(0).Rows(0).Item("LRDate")
            End If
            If DSHeader.Tables(0).Rows(0).Item("PODate") <> "" Then
                rep.cellOrderDate.Text = DSHeader.Tables(0).Rows(0).Item("PODate")
            End If
            If DSHeader.Tables(0).Rows(0).Item("PONumber") <> "" Then
                rep.cellOrderNo.Text = DSHeader.Tables(0).Rows(0).Item("PONumber")
            End If
            rep.cellGRcptNo.Text = InvoiceNo
            rep.cellSupDate.Text = invoiceDateStr
            Errorcheck = "Ixtelin Databinding"
            ' With DataSource set to the DataSet and DataMember set to Products, the detail band
            ' repeats once per line. Each cell binds through a "Products.Column" path in that same
            ' DataSet.
            rep.DataSource = DSDetail
            rep.DataMember = "Products"

            rep.cellSNo.DataBindings.Add("Text", DSDetail, "Products.SNo")
            rep.cellArticle.DataBindings.Add("Text", DSDetail, "Products.AlternateProductCodes")
            rep.cellSizeDetails.DataBindings.Add("Text", DSDetail, "Products.SizeName")
            rep.cellQty.DataBindings.Add("Text", DSDetail, "Products.Quantity")
            rep.cellMRP.DataBindings.Add("Text", DSDetail, "Products.MRP")
            rep.cellRate.DataBindings.Add("Text", DSDetail, "Products.PurchasePrice")
            rep.cellAmount.DataBindings.Add("Text", DSDetail, "Products.Amount")

            ' Totals come from the header row, not from summing the bound lines. The "FIXED" named
            ' format always shows two decimals, so 1234.5 prints as "1234.50".
            rep.lblSubQty.text = DSHeader.Tables(0).Rows(0).Item("TotalQuantity").ToString
            rep.lblSubAmount.text = format(DSHeader.Tables(0).Rows(0).Item("GrossAmount"), "FIXED")
            rep.cellGrandTotal.text = Format(DSHeader.Tables(0).Rows(0).Item("NetAmount"), "FIXED")
            rep.cellCST.text = Format(DSHeader.Tables(0).Rows(0).Item("NetTax"), "FIXED")
            ' The tax cell always shows NetTax. Only its caption changes: "CST(+)" when CSTAmount
            ' is positive, "VAT(+)" otherwise.
            If DSHeader.Tables(0).Rows(0).Item("CSTAmount") > 0 Then
                rep.XrTableCell15.text = "CST(+)"
            Else
                rep.XrTableCell15.text = "VAT(+)"
            End If

            ' For purchase returns, the adjustment cell shows OtherCredits plus OtherDebits, so 10
            ' and 5 print as "15.00". Other types show ROD.
            If GRNTransid = 4 Then
                rep.cellROD.text = Format(CDbl(DSHeader.Tables(0).Rows(0).Item("OtherCredits")) + CDbl(DSHeader.Tables(0).Rows(0).Item("OtherDebits")), "FIXED")
            Else
                rep.cellROD.text = Format(DSHeader.Tables(0).Rows(0).Item("ROD"), "FIXED")
            End If
            ' The amount in words is built from NetAmount's string form, so it follows the header
            ' value rather than the formatted cell.
            rep.lblAmtinWords.Text = Web.Help.Helper.AmountInWords(DSHeader.Tables(0).Rows(0).Item("NetAmount").ToString)

            ' The declaration text is an optional RTF file under a folder named after the client
            ' with its spaces removed ("My Client" becomes "MyClient"). Server.MapPath needs
            ' HttpContext.Current, so this works only while a web request is running.
            If IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("/shopaid/invoiceprint/" & Setup.GetClientName(Con).Replace(" ", "") & "/Declaration/Declaration.rtf")) Then
                rep.lblDeclaration.LoadFile(System.Web.HttpContext.Current.Server.MapPath("/shopaid/invoiceprint/" & Setup.GetClientName(Con).Replace(" ", "") & "/Declaration/Declaration.rtf"))
            End If

            ' Terms are loaded the same way and left as designed when the file is absent.
            If IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("/shopaid/invoiceprint/" & Setup.GetClientName(Con).Replace(" ", "") & "/Terms/Terms.rtf")) Then
                rep.lblTerms.LoadFile(System.Web.HttpContext.Current.Server.MapPath("/shopaid/invoiceprint/" & Setup.GetClientName(Con).Replace(" ", "") & "/Terms/Terms.rtf"))
            End If

            ' The brand name is added after whatever text the footer label was designed with.
            rep.lblFooterStoreBrandName.text = rep.lblFooterStoreBrandName.text & StoreNode.Attributes("StoreBrandName").Value

            rep.lblUser.Text = DSHeader.Tables(0).Rows(0).Item("UserName")
            rep.cellSupRemark.Text = DSHeader.Tables(0).Rows(0).Item("Remarks")


            Dim dv As DataView
            Errorcheck = "Tax Breakup"
            ''cell by cell Calculation
            dv = DSReport.Tables(0).DefaultView
            Dim dtTax As DataTable = dv.ToTable(True, "PurchaseTaxCode", "PTax")
            Dim taxvalue, basicamount As Decimal
            Dim I, J As Integer

            Taxtable = New DataTable("TAX")
            Taxtable.Columns.Add(New DataColumn("PurchaseTaxCode", System.Type.GetType("System.String")))
            Taxtable.Columns.Add(New DataColumn("BasicAmount", System.Type.GetType("System.Decimal")))
            Taxtable.Columns.Add(New DataColumn("TaxValue", System.Type.GetType("System.Decimal")))

            Errorcheck = "Tax Breakup Row"
            ' For each tax pair, the inner loop adds up Amount and TotalTax over all tax-detail
            ' lines with the same PurchaseTaxCode. For example, lines of 100 and 200 with taxes 5
            ' and 10 give a basic amount of 300 and a tax value of 15. Val turns non-numeric text
            ' into 0.
            For I = 0 To dtTax.Rows.Count - 1
                basicamount = 0
                taxvalue = 0
                Errorcheck = "27"
                For J = 0 To DSReport.Tables(0).Rows.Count - 1
                    If dtTax.Rows(I).Item("PurchaseTaxCode") = DSReport.Tables(0).Rows(J).Item("PurchaseTaxCode") Then
                        basicamount = basicamount + Val(DSReport.Tables(0).Rows(J).Item("Amount"))
                        taxvalue = taxvalue + Val(DSReport.Tables(0).Rows(J).Item("TotalTax"))
                    End If
                Next

                Dim newrow As DataRow = Taxtable.NewRow
                ' The printed label is the PTax text, not the code used for grouping.
                newrow.Item("PurchaseTaxCode") = dtTax.Rows(I).Item("PTax")
                newrow.Item("BasicAmount") = basicamount
                newrow.Item("TaxValue") = taxvalue
                Taxtable.Rows.Add(newrow)
                Errorcheck = "28"
            Next
            Taxtable.AcceptChanges()
            Errorcheck = "29"
            ' All added breakup rows share one font so that they match the designed first row.
            Dim TaxFont As New Font("Tahoma", 8.25, FontStyle.Regular)
            Errorcheck = "30"
            If Taxtable.Rows.Count > 0 Then
                For D As Integer = 0 To Taxtable.Rows.Count - 1
                    Row = Taxtable.Rows(D)
                    ' The first tax entry fills the designed row's cells. Each further entry
                    ' becomes a new table row appended to tblTax.
                    Select Case (D + 1)
                        Case 1
                            Errorcheck = "31"

                            rep.RowTax.Text = Row.Item("PurchaseTaxCode")
                            rep.RowBasicAmount.Text = Format(Val(Row.Item("BasicAmount")), PrecisionText1)
                            rep.RowTaxValue.Text = Format(Val(Row.Item("TaxValue")), PrecisionText1)

                        Case Else
                            Errorcheck = "32"
                            Dim RowX As New DevExpress.XtraReports.UI.XRTableRow
                            RowX.Font = TaxFont
                            RowX.Width = 100
                            RowX.Height = 16
                            Errorcheck = "33"
                            Dim C0 As New DevExpress.XtraReports.UI.XRTableCell
                            C0.Width = 100
                            C0.Font = TaxFont
                            C0.Text = (Row.Item("PurchaseTaxCode"))
                            C0.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                            C0.BorderColor = Color.Black
                            ' The first cell gets left, right and bottom borders and the next two
                            ' get right and bottom, so each added row closes its own cells against
                            ' the row above.
                            C0.Borders = DevExpress.XtraPrinting.BorderSide.Left Or DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                            RowX.Cells.Add(C0)
                            Errorcheck = "34"
                            C0 = New DevExpress.XtraReports.UI.XRTableCell
                            C0.Width = 100
                            C0.Font = TaxFont
                            C0.Text = Format(Val(Row.Item("BasicAmount")), PrecisionText1)
                            C0.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                            C0.BorderColor = Color.Black
                            C0.Borders = DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                            RowX.Cells.Add(C0)
                            Errorcheck = "35"
                            C0 = New DevExpress.XtraReports.UI.XRTableCell
                            C0.Width = 100

                            C0.Font = TaxFont
                            C0.Text = Format(Val(Row.Item("TaxValue")), PrecisionText1)
                            C0.TextAlignment = DevExpress.XtraPrinting.TextAlignment.MiddleCenter
                            C0.BorderColor = Color.Black
                            C0.Borders = DevExpress.XtraPrinting.BorderSide.Right Or DevExpress.XtraPrinting.BorderSide.Bottom
                            RowX.Cells.Add(C0)
                            Errorcheck = "TaxBreakup Row36"
                            rep.tblTax.Rows.Add(RowX)
                    End Select
                Next
            End If


            Return rep

        Catch ex As Exception
            ' The original message is kept and the Errorcheck stage is appended, so the caller
            ' sees both what failed and where.
            Throw New ApplicationException(ex.Message & " Errorcheck - " & Errorcheck)
        Finally
            ' The connection is closed on success and on failure alike. The returned report holds
            ' only DataSets, which need no open connection.
            If Con IsNot Nothing AndAlso Con.State <> ConnectionState.Closed Then
                Con.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs the detail procedure and builds an InvoiceDetails XML string with one InvoiceDetail
    ''' element per row. Rows are numbered from 1, and numbers are formatted with the store's
    ''' precision options. When the procedure returns no rows, it returns the text "No Record
    ''' Found", which CreatePrint's root-tag test then skips.
    ''' </summary>
    Public Shared Function GetInvoiceCopyDetail4Print4Ixtelin(ByVal Con As Data.Common.DbConnection, ByVal ParamTable As Hashtable, ByVal TempGRN As Boolean, Optional ByVal DecimalPrecision As Integer = 0) As String
        Dim Cmd As Data.Common.DbCommand
        Dim Reader As Data.Common.DbDataReader
        Dim SNo As Integer = 1
        Try
            Cmd = Factory.CreateCommand(Con)
            Cmd.Connection = Con
            Cmd.CommandType = CommandType.StoredProcedure
            ' The flag picks between the temporary-receipt and regular detail procedures. Both
            ' receive the same parameters.
            If TempGRN = True Then
                Cmd.CommandText = "ssp_InvoiceCopyTempDetailXML"
            Else
                Cmd.CommandText = "ssp_InvoiceCopyDetailXML"
            End If
            Dim Key As String
            ' Every Hashtable key becomes a parameter of the same name with its value, so callers
            ' control the parameter set through the keys they add.
            For Each Key In ParamTable.Keys
                Cmd.Parameters.Add(Factory.CreateParameter(Con, Key, ParamTable(Key)))
            Next

            Dim elem As Xml.XmlElement
            Dim Out As String
            Dim PrecisionText1, PrecisionText2, PrecisionText3, PrecisionText4, X, StorePrecision As String
            'Precision4Quantity
            X = Convert.ToString(Helper.GetOptionValue4ParamKey("Precision4Quantity", ParamTable("SCode"), Con, Nothing))
            ' An empty option falls back to "0" for quantity precision. An empty Precision option
            ' falls back to "2" a few lines down.
            If X = "" Then X = "0"
            PrecisionText2 = Web.Help.Helper.GetPrecision4FormatFnc(X)
            'Precision
            X = Convert.ToString(Helper.GetOptionValue4ParamKey("Precision", ParamTable("SCode"), Con, Nothing))
            If X = "" Then X = "2"
            PrecisionText1 = Web.Help.Helper.GetPrecision4FormatFnc(X)
            '---------
            PrecisionText3 = Web.Help.Helper.GetPrecision4FormatFnc(Helper.GetWebSettingsOptionValue("Precision4Quantity", ParamTable("SCode"), Con, Nothing))
            PrecisionText4 = Web.Help.Helper.GetPrecision4FormatFnc(Helper.GetWebSettingsOptionValue("Precision4Cost", ParamTable("SCode"), Con, Nothing))
            Dim store As Store
            store = New Store("StoreCode=" & ParamTable("SCode"), Con)
            StorePrecision = Web.Help.Helper.GetPrecision4FormatFnc(store.Precision)
            Reader = Cmd.ExecuteReader
            If Reader.HasRows Then
                Dim InvoiceDetails As New Xml.XmlDocument
                InvoiceDetails.LoadXml("<InvoiceDetails></InvoiceDetails>")
                While Reader.Read
                    elem = InvoiceDetails.CreateElement("InvoiceDetail")
                    ' SNo increases for every row read, so serial numbers run 1, 2, 3 in the order
                    ' the procedure returns rows.
                    elem.SetAttribute("SNo", SNo)
                    SNo = SNo + 1
                    ' A column that is DBNull gets no attribute. After ReadXml, that row has no
                    ' value in the column.
                    If Not Reader.IsDBNull(Reader.GetOrdinal("Quantity")) Then elem.SetAttribute("Quantity", Format(Reader.GetValue(Reader.GetOrdinal("Quantity")), PrecisionText3))
                    If Not Reader.IsDBNull(Reader.GetOrdinal("MRP")) Then elem.SetAttribute("MRP", Format(Reader.GetValue(Reader.GetOrdinal("MRP")), PrecisionText1))
                    If Not Reader.IsDBNull(Reader.GetOrdinal("AlternateProductCodes")) Then elem.SetAttribute("AlternateProductCodes", Reader.GetValue(Reader.GetOrdinal("AlternateProductCodes")))
                    ' MRP and PurchasePrice are formatted with the Precision pattern, so
                    ' CreatePrint later multiplies these formatted strings.
                    If Not Reader.IsDBNull(Reader.GetOrdinal("PurchasePrice")) Then elem.SetAttribute("PurchasePrice", Format(Reader.GetValue(Reader.GetOrdinal("PurchasePrice")), PrecisionText1))
                    If Not Reader.IsDBNull(Reader.GetOrdinal("SizeName")) Then elem.SetAttribute("SizeName", Reader.GetValue(Reader.GetOrdinal("SizeName")))
                    InvoiceDetails.DocumentElement.AppendChild(elem)
                End While
                Out = InvoiceDetails.OuterXml
                InvoiceDetails = Nothing
            Else
                Out = "No Record Found"
            End If
            ' The reader is closed here and then set to Nothing, so the second close in Finally
            ' runs only when an exception interrupted this path.
            Reader.Close()
            Reader = Nothing
            GetInvoiceCopyDetail4Print4Ixtelin = Out
        Catch ex As Exception
            Throw ex
        Finally
            ' The command is disposed on both success and failure. The connection stays open for
            ' the caller to close.
            If Not Cmd Is Nothing Then
                Cmd.Dispose()
            End If
            If Not Reader Is Nothing Then
                Reader.Close()
            End If
        End Try
    End Function

#Region "Properties"

    Public Property FilePath() As String Implements IInvoicePrint.FilePath
        Get
            Return Print_FilePath
        End Get
        Set(ByVal value As String)
            Print_FilePath = value
        End Set
    End Property
    Public Property Mode() As String Implements IInvoicePrint.Mode
        Get
            Return Print_Mode
        End Get
        Set(ByVal value As String)
            Print_Mode = value
        End Set
    End Property
    ''' <summary>
    ''' The store code selects the precision and title options, keys the helper parameters and names
    ''' the store whose address is printed.
    ''' </summary>
    Public Property StoreCode() As Integer Implements IInvoicePrint.StoreCode
        Get
            Return Print_StoreCode
        End Get
        Set(ByVal value As Integer)
            Print_StoreCode = value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements IInvoicePrint.TerminalNumber
        Get
            Return Print_TerminalNumber
        End Get
        Set(ByVal value As Integer)
            Print_TerminalNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Together with series, number and store code, the date identifies the transaction for every
    ''' lookup.
    ''' </summary>
    Public Property TransactionDate() As Date Implements IInvoicePrint.TransactionDate
        Get
            Return Print_TransactionDate
        End Get
        Set(ByVal value As Date)
            Print_TransactionDate = value
        End Set
    End Property

    Public Property TransactionNumber() As Integer Implements IInvoicePrint.TransactionNumber
        Get
            Return Print_TransactionNumber
        End Get
        Set(ByVal value As Integer)
            Print_TransactionNumber = value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements IInvoicePrint.TransactionSeries
        Get
            Return Print_TransactionSeries
        End Get
        Set(ByVal value As String)
            Print_TransactionSeries = value
        End Set
    End Property

    ''' <summary>
    ''' CreatePrint looks for "Copy" in this text to choose copy titles, and shows it as the title
    ''' when no other title text exists.
    ''' </summary>
    Public Property Type() As String Implements IInvoicePrint.Type
        Get
            Return Print_Type
        End Get
        Set(ByVal value As String)
            Print_Type = value
        End Set
    End Property

    ''' <summary>
    ''' True routes the header, detail and tax-detail reads to the temporary-receipt procedures and
    ''' the pending header lookup.
    ''' </summary>
    Public Property isTempGRN() As Boolean Implements IInvoicePrint.isTempGRN
        Get
            Return Print_isTempGrn
        End Get
        Set(ByVal value As Boolean)
            Print_isTempGrn = value
        End Set
    End Property

    Public Property ImagePath() As String Implements IInvoicePrint.ImagePath
        Get
            Return Print_ImagePath
        End Get
        Set(ByVal value As String)
            Print_ImagePath = value
        End Set
    End Property
#End Region
End Class
