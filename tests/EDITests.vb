Imports Microsoft.Data.Sqlite
Imports Xunit
Imports AWSysEDI

' All tests share one database that AWSYS_DB names, so they sit in one class and run in turn.
Public Class EDITests
    ''' <summary>
    ''' Runs once, before the first test. It deletes any leftover file for this process, so each run
    ''' starts empty. It must set AWSYS_DB before any SysServer is built, because the server reads
    ''' the setting only in its constructor.
    ''' </summary>
    Shared Sub New()
        Dim strFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "awedi-" & Environment.ProcessId & ".db")

        IO.File.Delete(strFile)
        Environment.SetEnvironmentVariable("AWSYS_DB", "Data Source=" & strFile)
        Using objConnection As New SqliteConnection("Data Source=" & strFile)
            objConnection.Open()
            Dim objCommand As SqliteCommand = objConnection.CreateCommand()
            ' schema.sql is read from the current folder, and the seed rows are appended to the
            ' same text. ExecuteNonQuery runs every statement in it in order.
            objCommand.CommandText = IO.File.ReadAllText("schema.sql") & "
Insert Into MTObject Values ('C1','Cust','TX1','Addr','RB','R1','UB','U1','S1');
Insert Into MTFeeType Values ('OF','Ocean');
Insert Into SvcOrderProfit Values (7, 6.5, 0.9, 7.8, 0.05);
Insert Into SvcOrderBill Values (10,'OB10','2026-12-01','CA','SHA','SHIP','V1',7), (11,'OB11','2026-11-20','','HKG','','V9',7);
Insert Into SvcAccount Values (1,'A1',11,'C1',0,120.5,1), (2,'A2',10,'C1',1,150,0), (3,'A3',10,'C1',2,10,7.1), (4,'A4',10,'C1',3,10,1), (5,'A5',10,'C1',9,10,0);
Insert Into SvcOrderFee Values (1,'OF',100), (1,'XX',20.5), (2,'OF',150), (3,'OF',10), (4,'OF',10), (5,'OF',10);
Insert Into SvcInvoice Values (6,'I6','C1','2026-12-02',1,300,'NYC','BL6','ANNA','W12');
Insert Into SvcInvoiceFee Values (6,'OF',250), (6,'XX',50);"
            objCommand.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Connect() As SysEDI
        Dim objEDI As New SysEDI

        ' Fails the test at once when the server could not connect, instead of failing later on a
        ' query.
        Assert.True(objEDI.SetService(New AWSysBase.SysServer))
        Return objEDI
    End Function

    <Fact>
    Public Sub GetEDIAccountWritesOneRecordPerFee()
        ' "\n" in a VB literal is a backslash and an n, not a line break. The head combines
        ' account 1, its order bill 11 (OB11, HKG, V9, 2026-11-20) and customer C1.
        Dim strHead As String = "增票,A1,2026-11-20,,Cust,TX1,Addr,RB R1,A1  OB11  HKG\nV9  2026-11-20,,,,,,,,,,"
        ' One line per fee row of account 1. Fee OF gets the MTFeeType name "Ocean", and XX has no
        ' name, so its field is empty. Rate 1 with currency 0 leaves 100 and 20.5 unchanged.
        Dim strAccount1 As String = strHead & "Ocean,,票,1,100.00,0.06,0,0,0" & vbCrLf & strHead & ",,票,1,20.50,0.06,0,0,0" & vbCrLf
        Dim objEDI As SysEDI = Connect()

        Assert.Equal(strAccount1, objEDI.GetEDIAccount(0, "1"))
        ' IDs are joined by commas and their output is concatenated in the given order; ID 99 has
        ' no row and adds nothing.
        Assert.Equal(objEDI.GetEDIAccount(0, "5") & strAccount1, objEDI.GetEDIAccount(0, "5,99,1"))
    End Sub

    <Fact>
    Public Sub GetEDIAccountConvertsByTheAccountRate()
        ' Account 2 has rate 0 and currency 1, so its 150 fee is multiplied by 6.5 from the
        ' SvcOrderProfit row: 150 × 6.5 = 975.00.
        Dim objEDI As SysEDI = Connect()

        ' Rate 0 or 1 takes the currency's SvcOrderProfit column; another rate is used as it is.
        Assert.EndsWith(",A2,2026-12-01,,Cust,TX1,Addr,UB U1,150USD\nA2  OB10  CA-SHA\nSHIP V1  2026-12-01,,,,,,,,,,Ocean,,票,1,975.00,0.06,0,0,0" & vbCrLf, objEDI.GetEDIAccount(0, "2"))
        Assert.Contains("10HKD\n", objEDI.GetEDIAccount(0, "3"))
        ' Account 3 has rate 7.1, so 10 × 7.1 = 71.00.
        Assert.Contains(",71.00,", objEDI.GetEDIAccount(0, "3"))
        ' Account 4 has rate 1 and currency 3, so it takes 7.8: 10 × 7.8 = 78.00.
        Assert.Contains(",78.00,", objEDI.GetEDIAccount(0, "4"))
        ' A code outside 1 to 4 has no name and no rate.
        Assert.Contains(",UB U1,10\nA5", objEDI.GetEDIAccount(0, "5"))
        Assert.Contains(",10.00,", objEDI.GetEDIAccount(0, "5"))
    End Sub

    <Fact>
    Public Sub GetEDIInvoiceKeepsFeesInTheirCurrency()
        Dim strHead As String = "增票,I6,2026-12-02,,Cust,TX1,Addr,UB U1,300USD\nI6 NYC BL6\nANNA W12 2026-12-02,,,,,,,,,,"

        ' The invoice is in currency 1 but its fees of 250 and 50 are written unconverted.
        Assert.Equal(strHead & "Ocean,,票,1,250.00,0.06,0,0,0" & vbCrLf & strHead & ",,票,1,50.00,0.06,0,0,0" & vbCrLf, Connect().GetEDIInvoice(0, "6"))
    End Sub

    <Fact>
    Public Sub SetServiceRefusesAnUnconnectedServer()
        ' The setting is saved and restored in Finally, so the later tests that share the database
        ' still find it even when the assertion fails.
        Dim strSetting As String = Environment.GetEnvironmentVariable("AWSYS_DB")

        Environment.SetEnvironmentVariable("AWSYS_DB", Nothing)
        Try
            ' With AWSYS_DB unset, SysServer never opens its connection, so SetService sees no
            ' connection.
            Assert.False(New SysEDI().SetService(New AWSysBase.SysServer))
        Finally
            Environment.SetEnvironmentVariable("AWSYS_DB", strSetting)
        End Try
    End Sub

    <Fact>
    Public Sub CommonFormatsFields()
        Dim objService As New AWSysBase.SysServer

        ' Rounds to the given number of decimals: 3.14159 gives 3.14 with 2 and 3.1416 with 4.
        Assert.Equal("3.14", FormatNum(3.14159, 2))
        Assert.Equal("3", FormatNum(3.14159, 0))
        Assert.Equal("3.1416", FormatNum(3.14159, 4))
        ' A colon becomes "?" and a quote becomes "~". Length 0 keeps the whole text, 3 cuts it
        ' and 4 pads it with spaces.
        Assert.Equal("a?b~c", FormatField(objService, "a:b'c", 0))
        Assert.Equal("abc", FormatField(objService, "abcdef", 3))
        Assert.Equal("ab  ", FormatField(objService, "ab", 4))
        Assert.Equal("20261201", FormatDate(objService, #12/1/2026#))
        ' Nothing for a Date is Date.MinValue, which formats as "".
        Assert.Equal("", FormatDate(objService, Nothing))
        ' Each separator shown, including CR LF, becomes a space, and the run of four spaces
        ' shrinks to one.
        Assert.Equal("a b c d e f", ClearUnvalidChar("a,b" & ChrW(65281) & "c" & vbCrLf & "d" & vbTab & "e" & ChrW(12288) & "    f"))
        ' C1's last seeded MTObject column is S1; an empty object number gives "".
        Assert.Equal("S1", GetObjectStandarCode(objService, "C1"))
        Assert.Equal("", GetObjectStandarCode(objService, ""))
    End Sub
End Class
