Imports ADODB

''' <summary>
''' The business objects that AWSysEDI loads. Each LoadFromDB reads its own table by its key and
''' returns False, leaving the properties as they were, when no row has that key.
''' </summary>
Module modMain
    ' One server for the module, opened from AWSYS_DB on first use.
    Friend G_objService As New AWSysBase.SysServer

    ''' <summary>
    ''' Builds "Select * From &lt;table&gt; Where &lt;key&gt;=?1" and binds vKey as ?1, so the key
    ''' is compared as a value. The table and key names go into the text as given. The result starts
    ''' on the first matching row and is at EOF when none matches.
    ''' </summary>
    Friend Function LoadRow(ByVal strTable As String, ByVal strKey As String, ByVal vKey As Object) As Recordset
        Return G_objService.DBConnection.Execute("Select * From " & strTable & " Where " & strKey & "=?1", vKey)
    End Function

    ''' <summary>
    ''' Reads the named column of the current row through SB_MyTrim, so a null column gives "" and
    ''' surrounding spaces are removed.
    ''' </summary>
    Friend Function GetText(ByVal objRecordSet As Recordset, ByVal strName As String) As String
        Return G_objService.SB_MyTrim(objRecordSet.Fields(strName).Value)
    End Function

    ''' <summary>
    ''' Goes through SB_MyVal, so a null column gives 0 and text is read by Val from its leading
    ''' digits: "120.5" gives 120.5 and "12abc" gives 12.
    ''' </summary>
    Friend Function GetNum(ByVal objRecordSet As Recordset, ByVal strName As String) As Double
        Return G_objService.SB_MyVal(objRecordSet.Fields(strName).Value)
    End Function

    ' An empty date is Date.MinValue.
    Friend Function GetDate(ByVal objRecordSet As Recordset, ByVal strName As String) As Date
        ' The value is read as trimmed text first, so a null or blank column takes the
        ' Date.MinValue branch, which SysServer.GetShowDate turns back into "".
        Dim strValue As String = GetText(objRecordSet, strName)

        If strValue = "" Then Return Date.MinValue
        ' CDate parses the trimmed text, so a column holding "2026-12-01" becomes 1 December 2026.
        Return CDate(strValue)
    End Function
End Module

Public Class SvcAccount
    Public Property AccountCode As String = ""
    Public Property OrderBillID As Integer
    Public Property TitleObjectNo As String = ""
    Public Property CurrencyType As Integer
    Public Property TotalFeeAmount As Decimal
    Public Property AccExchRate As Decimal

    ''' <summary>
    ''' GetNum's Double is converted on assignment: to Integer for OrderBillID and CurrencyType,
    ''' which rounds to the nearest whole number with halves going to even, and to Decimal for the
    ''' two amounts. Only the first matching row is read.
    ''' </summary>
    Public Function LoadFromDB(ByVal lAccountID As Integer) As Boolean
        Dim objRecordSet As Recordset = LoadRow("SvcAccount", "AccountID", lAccountID)

        ' The return comes before any property is set, so an object reused for a missing key keeps
        ' the previous record's values.
        If objRecordSet.EOF Then Return False
        AccountCode = GetText(objRecordSet, "AccountCode")
        OrderBillID = GetNum(objRecordSet, "OrderBillID")
        TitleObjectNo = GetText(objRecordSet, "TitleObjectNo")
        CurrencyType = GetNum(objRecordSet, "CurrencyType")
        TotalFeeAmount = GetNum(objRecordSet, "TotalFeeAmount")
        AccExchRate = GetNum(objRecordSet, "AccExchRate")
        Return True
    End Function
End Class

Public Class SvcOrderBill
    Public Property OrderBillCode As String = ""
    Public Property ShippingDate As Date
    Public Property AirCarrierCode As String = ""
    Public Property DRCode As String = ""
    Public Property VessleName As String = ""
    Public Property Voyage As String = ""

    Public Function LoadFromDB(ByVal lOrderBillID As Integer) As Boolean
        ' Keyed by OrderBillID; a row with a blank carrier code or vessel name simply leaves that
        ' property "".
        Dim objRecordSet As Recordset = LoadRow("SvcOrderBill", "OrderBillID", lOrderBillID)

        If objRecordSet.EOF Then Return False
        OrderBillCode = GetText(objRecordSet, "OrderBillCode")
        ' A blank ShippingDate becomes Date.MinValue rather than failing in CDate.
        ShippingDate = GetDate(objRecordSet, "ShippingDate")
        AirCarrierCode = GetText(objRecordSet, "AirCarrierCode")
        DRCode = GetText(objRecordSet, "DRCode")
        VessleName = GetText(objRecordSet, "VessleName")
        Voyage = GetText(objRecordSet, "Voyage")
        Return True
    End Function
End Class

Public Class MTObject
    Public Property ObjectNameC As String = ""
    Public Property TaxCode As String = ""
    Public Property EMail3 As String = ""
    Public Property RMBBankName As String = ""
    Public Property RMBBankCode As String = ""
    Public Property USDBankName As String = ""
    Public Property USDBankCode As String = ""

    Public Function LoadFromDB(ByVal strObjectNo As String) As Boolean
        ' The string key is bound as a parameter, so an object number that contains quotes is
        ' still matched as plain text.
        Dim objRecordSet As Recordset = LoadRow("MTObject", "ObjectNo", strObjectNo)

        If objRecordSet.EOF Then Return False
        ObjectNameC = GetText(objRecordSet, "ObjectNameC")
        TaxCode = GetText(objRecordSet, "TaxCode")
        EMail3 = GetText(objRecordSet, "EMail3")
        RMBBankName = GetText(objRecordSet, "RMBBankName")
        RMBBankCode = GetText(objRecordSet, "RMBBankCode")
        USDBankName = GetText(objRecordSet, "USDBankName")
        USDBankCode = GetText(objRecordSet, "USDBankCode")
        Return True
    End Function
End Class

Public Class SvcInvoice
    Public Property AccountCode As String = ""
    Public Property AccountObjectNo As String = ""
    Public Property ShippingDate As Date
    Public Property CurrencyType As Integer
    Public Property TotalFeeAmount As Decimal
    Public Property DRCode As String = ""
    Public Property BLCode As String = ""
    Public Property VessleName As String = ""
    Public Property Voyage As String = ""

    Public Function LoadFromDB(ByVal lInvoiceID As Integer) As Boolean
        ' Reads the same kind of fields as SvcAccount and SvcOrderBill combined, but from the
        ' single SvcInvoice row, so no second lookup is needed.
        Dim objRecordSet As Recordset = LoadRow("SvcInvoice", "InvoiceID", lInvoiceID)

        If objRecordSet.EOF Then Return False
        AccountCode = GetText(objRecordSet, "AccountCode")
        AccountObjectNo = GetText(objRecordSet, "AccountObjectNo")
        ShippingDate = GetDate(objRecordSet, "ShippingDate")
        CurrencyType = GetNum(objRecordSet, "CurrencyType")
        ' The Double from GetNum becomes Decimal here, so 300 stays 300.
        TotalFeeAmount = GetNum(objRecordSet, "TotalFeeAmount")
        DRCode = GetText(objRecordSet, "DRCode")
        BLCode = GetText(objRecordSet, "BLCode")
        VessleName = GetText(objRecordSet, "VessleName")
        Voyage = GetText(objRecordSet, "Voyage")
        Return True
    End Function
End Class
