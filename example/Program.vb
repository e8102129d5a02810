' Runs AWSysEDI as its caller does: "account 1,2" or "invoice 5" writes the records of those IDs
' to the file SysEDI.FileName names, in the current folder, and prints that name.
Module Program
    Function Main(ByVal strArgs() As String) As Integer
        Dim objEDI As New AWSysEDI.SysEDI
        Dim strFileName As String

        If Not objEDI.SetService(New AWSysBase.SysServer) Then
            Console.Error.WriteLine("Not connected: set AWSYS_DB to a SQLite connection string.")
            Return 1
        End If
        strFileName = objEDI.FileName
        If strArgs(0) = "invoice" Then
            IO.File.WriteAllText(strFileName, objEDI.GetEDIInvoice(0, strArgs(1)))
        Else
            IO.File.WriteAllText(strFileName, objEDI.GetEDIAccount(0, strArgs(1)))
        End If
        Console.WriteLine(strFileName)
        Return 0
    End Function
End Module
