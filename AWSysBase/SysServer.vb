Imports ADODB

''' <summary>
''' The system's base object: the database connection that AWSYS_DB names (a SQLite connection
''' string such as "Data Source=aw.db"), and the helpers that every module shares.
''' </summary>
Public Class SysServer
    Public DBConnection As New Connection

    Public Sub New()
        Dim strConnect As String = Environment.GetEnvironmentVariable("AWSYS_DB")

        ' With no setting the server stays unconnected.
        If strConnect <> "" Then DBConnection.Open(strConnect)
    End Sub

    Public Function DB_IsConnect() As Boolean
        Return DBConnection.State = 1
    End Function

    Public Function DB_ExecSelectSQL(ByVal strSQL As String, ByVal bFlag As Boolean) As Recordset
        Return DBConnection.Execute(strSQL)
    End Function

    ' bFlag True turns the code vValue of constant type lConstType into its name, "" when unknown.
    Public Function DB_ConstConvert(ByVal bFlag As Boolean, ByVal lConstType As Long, ByVal vValue As Object) As String
        Dim objRecordSet As Recordset

        objRecordSet = DBConnection.Execute("Select ConstName From SysConst Where ConstType=?1 And ConstValue=?2", lConstType, vValue)
        If objRecordSet.EOF Then Return ""
        Return SB_MyTrim(objRecordSet.Fields("ConstName").Value)
    End Function

    Public Function SB_MyTrim(ByVal vValue As Object) As String
        If vValue Is Nothing OrElse IsDBNull(vValue) Then Return ""
        Return Trim(CStr(vValue))
    End Function

    Public Function SB_MyVal(ByVal vValue As Object) As Double
        If vValue Is Nothing OrElse IsDBNull(vValue) Then Return 0
        Return Val(CStr(vValue))
    End Function

    ' bFlag False keeps the text on the left and pads with spaces on the right.
    Public Function SB_GetStringFixLength(ByVal strValue As String, ByVal lLen As Integer, ByVal bFlag As Boolean) As String
        Return Left(strValue, lLen).PadRight(lLen)
    End Function

    Public Function GetShowDate(ByVal dValue As Date) As String
        If dValue = Date.MinValue Then Return ""
        Return Format(dValue, "yyyy-MM-dd")
    End Function
End Class
