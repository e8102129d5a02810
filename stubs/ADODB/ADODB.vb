' Stand-in for Microsoft's ADO (a Windows COM library this machine cannot load): only the members
' AWSysEDI calls, handing every statement on to SQLite through Microsoft.Data.Sqlite.
Imports Microsoft.Data.Sqlite
Imports System.Text.RegularExpressions

Public Class Connection
    Private objConnection As SqliteConnection

    ' 1 (adStateOpen) once Open has run, 0 before.
    Public ReadOnly Property State() As Integer
        Get
            If objConnection Is Nothing Then Return 0
            Return 1
        End Get
    End Property

    Public Sub Open(ByVal strConnectionString As String)
        objConnection = New SqliteConnection(strConnectionString)
        objConnection.Open()
    End Sub

    ' Each ?N in strCommandText takes the Nth of vParams. SQL Server's old outer join
    ' "From A,B Where a*=b And (...)" is read as "From A Left Join B On a=b Where (...)".
    Public Function Execute(ByVal strCommandText As String, ByVal ParamArray vParams() As Object) As Recordset
        Dim objCommand As SqliteCommand = objConnection.CreateCommand()
        Dim i As Integer

        objCommand.CommandText = Regex.Replace(strCommandText, "From (\w+),(\w+) Where ([\w.]+)\*=([\w.]+) And ", "From $1 Left Join $2 On $3=$4 Where ", RegexOptions.IgnoreCase)
        For i = 1 To vParams.Length
            objCommand.Parameters.AddWithValue("?" & i, vParams(i - 1))
        Next
        Using objReader As SqliteDataReader = objCommand.ExecuteReader()
            Return New Recordset(objReader)
        End Using
    End Function
End Class

' Holds every row of the result, as a static cursor does.
Public Class Recordset
    Private strNames() As String
    Private objRows As New List(Of Object())
    Private lRow As Integer

    Friend Sub New(ByVal objReader As SqliteDataReader)
        Dim vValues() As Object
        Dim i As Integer

        ReDim strNames(objReader.FieldCount - 1)
        For i = 0 To objReader.FieldCount - 1
            strNames(i) = objReader.GetName(i)
        Next
        Do While objReader.Read()
            ReDim vValues(objReader.FieldCount - 1)
            objReader.GetValues(vValues)
            objRows.Add(vValues)
        Loop
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            Return lRow >= objRows.Count
        End Get
    End Property

    Public Sub MoveNext()
        lRow = lRow + 1
    End Sub

    ' Lets the rows go; a closed recordset can't be read again.
    Public Sub Close()
        objRows = Nothing
    End Sub

    Public ReadOnly Property Fields(ByVal strName As String) As Field
        Get
            Return New Field(objRows(lRow)(Array.FindIndex(strNames, Function(s) String.Equals(s, strName, StringComparison.OrdinalIgnoreCase))))
        End Get
    End Property
End Class

Public Class Field
    Public ReadOnly Value As Object

    Friend Sub New(ByVal vValue As Object)
        Value = vValue
    End Sub
End Class
