' Builds comma-separated invoice export text from billing records, and holds shared text helpers.
' SysEDI is the entry point: SetService stores a connected SysServer, then GetEDIAccount or
' GetEDIInvoice creates a fresh EDI_Account or EDI_Invoice and passes that service and a
' comma-separated ID list to GetEDIContext. Each ID is loaded into the class's reused service
' objects and an exchange rate is worked out. A header of fields is then built once, and one
' CRLF-terminated line per fee row is written with that header repeated in front. modCommon holds
' standalone helpers that escape, fix the length of, reformat and clean field text.
Option Strict Off
Option Explicit On

Imports ADODB

Public Class EDI_Account
    ''' <summary>
    ''' Set by GetEDIContext and read by GetOneAccount and GetExchRate, so neither may run before it
    ''' is assigned.
    ''' </summary>
    Dim G_objService As AWSysBase.SysServer
    ''' <summary>
    ''' Reused for every ID in one call; GetOneAccount reloads them before reading.
    ''' </summary>
    Dim oAccount As New AWSvcMain.SvcAccount
    Dim oOBL As New AWSvcMain.SvcOrderBill
    Dim oObject As New AWSvcMain.MTObject

    ''' <summary>
    ''' Rate for the account being built; GetOneAccount resets it through GetExchRate before any fee
    ''' amount is multiplied by it.
    ''' </summary>
    Dim dExchrate As Decimal = 1

    ''' <summary>
    ''' Splits on commas and converts each piece with Val, so "12, 15" gives 12 and 15 and a
    ''' non-numeric piece gives 0. Results are joined in input order with no separator, because each
    ''' fee line already ends in CRLF.
    ''' </summary>
    Public Function GetEDIContext(ByVal objService As AWSysBase.SysServer, ByVal strMainIDs As String) As String
        Dim strID As String
        Dim strResult As String = ""

        G_objService = objService
        For Each strID In Split(strMainIDs, ",")
            strResult = strResult & GetOneAccount(Val(strID))
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Returns one line per fee row of the account. Returns an empty string if the account does not
    ''' load or has no fee rows. Every line repeats the same header.
    ''' </summary>
    Private Function GetOneAccount(ByVal lMainID As Integer) As String
        Dim strTmpStr As String
        Dim strReturn As String
        Dim strResult As String
        Dim objRecordSet As Recordset

        strResult = ""
        strTmpStr = ""
        strReturn = ""
        ' The order bill and the title object are loaded from IDs held on the account, so the
        ' account load must come first.
        If oAccount.LoadFromDB(lMainID) Then
            oOBL.LoadFromDB(oAccount.OrderBillID)
            oObject.LoadFromDB(oAccount.TitleObjectNo)

            ' Computed after the loads, because GetExchRate reads the currency, stored rate and
            ' order bill ID of oAccount.
            dExchrate = GetExchRate()

            ' Header fields are a fixed type literal, the account code, the shipping date as
            ' yyyy-MM-dd and an empty field. Then come the customer name, tax code, the EMail3
            ' value used as address and phone, and bank details.
            strReturn = "增票,"
            strReturn = strReturn & oAccount.AccountCode & ","
            strReturn = strReturn & Format(oOBL.ShippingDate, "yyyy-MM-dd") & ","
            strReturn = strReturn & "" & ","

            strReturn = strReturn & oObject.ObjectNameC & ","  '客户名称
            strReturn = strReturn & oObject.TaxCode & ","  '纳税人识别码
            strReturn = strReturn & oObject.EMail3 & ","  '地址，电话
            ' Currency type 0 picks the RMB bank details; any other currency type picks the USD
            ' ones.
            If oAccount.CurrencyType = 0 Then
                strReturn = strReturn & oObject.RMBBankName & " " & oObject.RMBBankCode & ","  '开行及帐号
            Else
                strReturn = strReturn & oObject.USDBankName & " " & oObject.USDBankCode & ","  '开行及帐号
            End If
            ' For foreign currency, the next field starts with the original total and the currency
            ' text from DB_ConstConvert list 41. In VB, "\n" is the two characters backslash and
            ' n, not a line break, so the text stays on one line.
            If oAccount.CurrencyType <> 0 Then '增加外币金额
                strReturn = strReturn & oAccount.TotalFeeAmount.ToString & G_objService.DB_ConstConvert(True, 41, oAccount.CurrencyType) & "\n"
            End If
            ' The remark field goes on with the account code and bill code, two spaces apart. Then
            ' come the route (carrier and DR code when a carrier is set) and the vessel with its
            ' voyage.
            strReturn = strReturn & oAccount.AccountCode & "  "
            strReturn = strReturn & oOBL.OrderBillCode & "  "

            '航次信息：航线
            strReturn = strReturn & IIf(oOBL.AirCarrierCode.Length > 0, oOBL.AirCarrierCode & "-" & oOBL.DRCode, oOBL.DRCode) & "\n"
            '航次信息：船次 航次
            strReturn = strReturn & IIf(oOBL.VessleName.Length > 0, oOBL.VessleName & " " & oOBL.Voyage, oOBL.Voyage) & "  "

            ' The shipping date closes the remark field, then eight empty fields follow.
            strReturn = strReturn & Format(oOBL.ShippingDate, "yyyy-MM-dd") & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            ' *= is the legacy SQL Server left outer join. A fee whose FeeTypeNo has no MTFeeType
            ' row is still listed, with a null type name.
            objRecordSet = G_objService.DBConnection.Execute("Select SvcOrderFee.*,FeeTypeNameC From SvcOrderFee,MTFeeType Where SvcOrderFee.FeeTypeNo*=MTFeeType.FeeTypeNo And (AccountID=" & lMainID & ")")
            Do While objRecordSet.EOF = False
                ' The extra comma adds one more empty field, so nine empty fields separate the
                ' shipping date from the fee name.
                strTmpStr = strReturn & ","
                'DR内容
                strTmpStr = strTmpStr & G_objService.SB_MyTrim(objRecordSet.Fields("FeeTypeNameC").Value) & ","
                strTmpStr = strTmpStr & "" & ","  'DR规格
                strTmpStr = strTmpStr & "票" & ","  '单位
                strTmpStr = strTmpStr & "1" & ","  'DR数量
                ' Converts the amount to local currency: FeeAmount 250 with dExchrate 6.8 gives
                ' 1700.00. Option Strict Off lets the trimmed value be multiplied directly.
                strTmpStr = strTmpStr & Format(G_objService.SB_MyTrim(objRecordSet.Fields("FeeAmount").Value) * dExchrate, "0.00") & ","
                strTmpStr = strTmpStr & "0.06" & ","  '税率
                ' Fixed unit, quantity 1 and tax rate 0.06 come before three zero fields; each fee
                ' line ends in CRLF.
                strTmpStr = strTmpStr & "0" & "," & "0" & "," & "0" & vbCr & vbLf
                strResult = strResult & strTmpStr

                objRecordSet.MoveNext()
            Loop
            objRecordSet.Close()
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Chooses the rate in this order: 1 for currency 0; then a stored account rate other than 0 or
    ''' 1; then the order bill's profit record; otherwise 1.
    ''' </summary>
    Private Function GetExchRate() As Decimal
        Dim mobjRecordSet As Recordset

        If oAccount.CurrencyType = 0 Then Return 1

        ' 0 and 1 both count as not set, so an account rate of exactly 1 falls through to the
        ' lookup.
        If oAccount.AccExchRate <> 1 And oAccount.AccExchRate <> 0 Then Return oAccount.AccExchRate

        ' The profit record is reached through SvcOrderBill.OrderProfitID, and only the first row
        ' is read.
        mobjRecordSet = G_objService.DB_ExecSelectSQL("Select SvcOrderProfit.* From SvcOrderBill,SvcOrderProfit Where SvcOrderBill.OrderProfitID=SvcOrderProfit.OrderProfitID And SvcOrderBill.OrderBillID=" & oAccount.OrderBillID.ToString, False)

        ' Finally closes the recordset even when a Case returns, before the value leaves the
        ' function.
        Try
            If mobjRecordSet.EOF = False Then
                ' Types 1 to 4 each map to one column. Any other type, or no row, ends at Return 1
                ' below.
                Select Case oAccount.CurrencyType
                    Case 1 'Usd
                        Return G_objService.SB_MyVal(mobjRecordSet.Fields("USDExchangeRate").Value)
                    Case 2 'Hkd
                        Return G_objService.SB_MyVal(mobjRecordSet.Fields("HKDExchangeRate").Value)
                    Case 3 'Eur
                        Return G_objService.SB_MyVal(mobjRecordSet.Fields("EURExchangeRate").Value)
                    Case 4 'Jpy
                        Return G_objService.SB_MyVal(mobjRecordSet.Fields("JPYExchangeRate").Value)
                End Select
            End If
        Finally
            mobjRecordSet.Close()
        End Try

        Return 1
    End Function
End Class

Module modCommon
    ''' <summary>
    ''' Returns the trimmed StandarCode for the object. Returns an empty string when the number is
    ''' empty or no row matches.
    ''' </summary>
    Public Function GetObjectStandarCode(ByVal G_objService As AWSysBase.SysServer, ByVal strObjectNo As String) As String

        If strObjectNo.Length = 0 Then Return ""

        Dim mobjRecordSet As Recordset
        ' Single quotes are doubled, so a number such as O'B stays one SQL string literal.
        mobjRecordSet = G_objService.DB_ExecSelectSQL("Select StandarCode From MTObject Where ObjectNo='" & Replace(strObjectNo, "'", "''") & "'", False)
        If Not mobjRecordSet.EOF Then
            Return G_objService.SB_MyTrim(mobjRecordSet.Fields("StandarCode").Value)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Colons become ? and single quotes become ~, so "a:b'c" becomes "a?b~c". A positive lMaxLen
    ''' then sets a fixed length through SB_GetStringFixLength; 0 or less returns the text as is.
    ''' </summary>
    Public Function FormatField(ByVal G_objService As AWSysBase.SysServer, ByVal strValue As String, ByVal lMaxLen As Long) As String
        '将冒号换成?号
        strValue = Replace(strValue, ":", "?")
        '将单引号换成~符号
        strValue = Replace(strValue, "'", "~")

        If strValue Is Nothing Then strValue = ""

        If lMaxLen > 0 Then '长度固定
            Return G_objService.SB_GetStringFixLength(strValue, CType(lMaxLen, Integer), False)
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' Removes hyphens from the GetShowDate display, so a yyyy-MM-dd display becomes yyyyMMdd; an
    ''' empty result stays empty. vValue must convert to Date.
    ''' </summary>
    Public Function FormatDate(ByVal G_objService As AWSysBase.SysServer, ByVal vValue As Object) As String
        Dim strValue As String

        strValue = G_objService.GetShowDate(CType(vValue, Date))
        If strValue <> "" Then
            strValue = Replace(strValue, "-", "")
        End If

        Return strValue
    End Function

    ''' <summary>
    ''' Formats with exactly lPoint decimals. FormatNum(3.14159, 2) builds the pattern 0.00 and
    ''' gives 3.14, and lPoint 0 rounds to a whole number.
    ''' </summary>
    Public Function FormatNum(ByVal dValue As Double, ByVal lPoint As Long) As String
        Dim lCount As Long
        Dim strTmp As String
        Dim strResult As String
        If lPoint = 0 Then
            strResult = Format(dValue, "0")
        Else
            For lCount = 1 To lPoint
                strTmp = strTmp & "0"
            Next lCount
            strResult = Format(dValue, "0." & strTmp)
        End If
        If lPoint = 1 Then
            strResult = Format(dValue, "0.0")
        End If
        If lPoint = 2 Then
            strResult = Format(dValue, "0.00")
        End If
        If lPoint = 3 Then
            strResult = Format(dValue, "0.000")
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Replaces punctuation with spaces and collapses whitespace, keeping ASCII letters, digits and
    ''' other non-ASCII text. Input must not be Nothing, because ToCharArray is called on it.
    ''' </summary>
    Public Function ClearUnvalidChar(ByVal input As String) As String
        Dim arrChar() As Char
        Dim strReturnValue As String
        Dim i As Integer

        arrChar = input.ToCharArray
        i = 0
        Do While i < arrChar.Length
            If arrChar(i) = " "c Then
            ElseIf arrChar(i) > " "c And arrChar(i) < "0"c Or arrChar(i) > "9"c And arrChar(i) < "A"c Or arrChar(i) > "Z"c And arrChar(i) < "a"c Or arrChar(i) > "z"c And AscW(arrChar(i)) < 127 Then
                arrChar(i) = " "c
            ElseIf AscW(arrChar(i)) > 65280 And AscW(arrChar(i)) < 65296 Or AscW(arrChar(i)) > 65305 And AscW(arrChar(i)) < 65313 Or AscW(arrChar(i)) > 65338 And AscW(arrChar(i)) < 65345 Or AscW(arrChar(i)) > 65370 And AscW(arrChar(i)) < 65375 Then
                arrChar(i) = " "c
            End If

            i += 1
        Loop
        strReturnValue = New String(arrChar)

        ' Only the CR LF pair is replaced, so a lone CR or LF is kept. 12288 is the ideographic
        ' space.
        strReturnValue = Replace(strReturnValue, vbCrLf, " ")
        strReturnValue = Replace(strReturnValue, vbTab, " ")
        strReturnValue = Replace(strReturnValue, ChrW(12288), " ")
        ' Each pass turns a run of n spaces into ceil(n/2). Thirteen passes therefore reduce any
        ' run of up to 8192 spaces to one, while 8193 spaces would leave two.
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")
        strReturnValue = Replace(strReturnValue, "  ", " ")

        Return strReturnValue
    End Function
End Module

''' <summary>
''' A connected service must be stored through SetService before GetEDIAccount or GetEDIInvoice,
''' which pass it on.
''' </summary>
Public Class SysEDI
    Private strErrorMsg As String = ""
    Private strFileName As String = ""
    Private G_objService As AWSysBase.SysServer

    Public Function SetService(ByRef objSvc As AWSysBase.SysServer) As Boolean
        ' The service is kept only if it is connected. Otherwise G_objService stays as it was and
        ' False is returned.
        If objSvc.DB_IsConnect() Then
            G_objService = objSvc
            Return True
        End If
        Return False
    End Function
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            If strFileName.Length = 0 Then
                ' The default name is rebuilt from the clock on every read, so two reads can
                ' differ. HH is the 24-hour clock.
                Return "EDI_" & Format(Now, "yyyyMMddHHmmss") & ".CSV"
            End If
            Return strFileName
        End Get
    End Property

    ''' <summary>
    ''' A new EDI_Account per call means no loaded objects carry over between calls. If SetService
    ''' never succeeded, G_objService is Nothing when passed.
    ''' </summary>
    Public Function GetEDIAccount(ByVal lType As Long, ByVal strMainIDs As String) As String
        Dim objEDIAccount As New EDI_Account

        Return objEDIAccount.GetEDIContext(G_objService, strMainIDs)
    End Function

    ''' <summary>
    ''' A new EDI_Invoice per call, given the service stored by SetService.
    ''' </summary>
    Public Function GetEDIInvoice(ByVal lType As Long, ByVal strMainIDs As String) As String
        Dim objEDIInvoice As New EDI_Invoice

        Return objEDIInvoice.GetEDIContext(G_objService, strMainIDs)
    End Function
End Class
''' <summary>
''' Same line layout as EDI_Account, but driven by an invoice. The customer comes from the invoice's
''' account object, and the remark carries DR and BL codes instead of the order bill code and route.
''' </summary>
Public Class EDI_Invoice
    Dim G_objService As AWSysBase.SysServer
    Dim oInvoice As New AWSvcMain.SvcInvoice
    Dim oObject As New AWSvcMain.MTObject

    ''' <summary>
    ''' Stays 1 because GetExchRate below returns 1 for every currency, so invoice fee amounts are
    ''' written unconverted.
    ''' </summary>
    Dim dExchrate As Decimal = 1

    Public Function GetEDIContext(ByVal objService As AWSysBase.SysServer, ByVal strMainIDs As String) As String
        Dim strID As String
        Dim strResult As String = ""

        G_objService = objService
        For Each strID In Split(strMainIDs, ",")
            strResult = strResult & GetOneInvoice(Val(strID))
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Returns one line per SvcInvoiceFee row of the invoice. Returns an empty string when the
    ''' invoice does not load or has no fee rows.
    ''' </summary>
    Private Function GetOneInvoice(ByVal lMainID As Integer) As String
        Dim strTmpStr As String
        Dim strReturn As String
        Dim strResult As String
        Dim objRecordSet As Recordset

        strResult = ""
        strTmpStr = ""
        strReturn = ""
        If oInvoice.LoadFromDB(lMainID) Then
            oObject.LoadFromDB(oInvoice.AccountObjectNo)

            dExchrate = GetExchRate()

            strReturn = "增票,"
            strReturn = strReturn & oInvoice.AccountCode & ","
            strReturn = strReturn & Format(oInvoice.ShippingDate, "yyyy-MM-dd") & ","
            strReturn = strReturn & "" & ","

            strReturn = strReturn & oObject.ObjectNameC & ","  '客户名称
            strReturn = strReturn & oObject.TaxCode & ","  '纳税人识别码
            strReturn = strReturn & oObject.EMail3 & ","  '地址，电话
            If oInvoice.CurrencyType = 0 Then
                strReturn = strReturn & oObject.RMBBankName & " " & oObject.RMBBankCode & ","  '开行及帐号
            Else
                strReturn = strReturn & oObject.USDBankName & " " & oObject.USDBankCode & ","  '开行及帐号
            End If
            ' As in EDI_Account, the foreign total starts the remark field, and "\n" is literal
            ' text.
            If oInvoice.CurrencyType <> 0 Then '增加外币金额
                strReturn = strReturn & oInvoice.TotalFeeAmount.ToString & G_objService.DB_ConstConvert(True, 41, oInvoice.CurrencyType) & "\n"
            End If
            ' Remark parts here are separated by single spaces, not two.
            strReturn = strReturn & oInvoice.AccountCode & " "
            strReturn = strReturn & oInvoice.DRCode & " "
            strReturn = strReturn & oInvoice.BLCode & "\n"

            strReturn = strReturn & IIf(oInvoice.VessleName.Length > 0, oInvoice.VessleName & " " & oInvoice.Voyage, oInvoice.Voyage) & " "

            strReturn = strReturn & Format(oInvoice.ShippingDate, "yyyy-MM-dd") & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            strReturn = strReturn & "" & ","
            ' Same left outer join as for order fees, keyed by InvoiceID; each line then adds one
            ' more empty field before the fee name.
            objRecordSet = G_objService.DBConnection.Execute("Select SvcInvoiceFee.*,FeeTypeNameC From SvcInvoiceFee,MTFeeType Where SvcInvoiceFee.FeeTypeNo*=MTFeeType.FeeTypeNo And (InvoiceID=" & lMainID & ")")
            Do While objRecordSet.EOF = False
                strTmpStr = strReturn & ","
                'DR内容
                strTmpStr = strTmpStr & G_objService.SB_MyTrim(objRecordSet.Fields("FeeTypeNameC").Value) & ","
                strTmpStr = strTmpStr & "" & ","  'DR规格
                strTmpStr = strTmpStr & "票" & ","  '单位
                strTmpStr = strTmpStr & "1" & ","  'DR数量
                ' With dExchrate fixed at 1 this only formats the amount, so 99.5 gives 99.50.
                strTmpStr = strTmpStr & Format(G_objService.SB_MyTrim(objRecordSet.Fields("FeeAmount").Value) * dExchrate, "0.00") & ","
                strTmpStr = strTmpStr & "0.06" & ","  '税率
                strTmpStr = strTmpStr & "0" & "," & "0" & "," & "0" & vbCr & vbLf
                strResult = strResult & strTmpStr

                objRecordSet.MoveNext()
            Loop
            objRecordSet.Close()
        End If

        Return strResult
    End Function

    Private Function GetExchRate() As Decimal
        Return 1
    End Function
End Class
