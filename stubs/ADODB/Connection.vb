' Stand-in for ADODB.Connection (see README): opens a SQLite file through Mono.Data.Sqlite in place of
' SQL Server (Provider=SQLOLEDB.1: the file <Initial Catalog>.db in the folder that Data Source names)
' or Access (Provider=Microsoft.Jet.OLEDB.4.0: the file at Data Source), and rewrites the T-SQL forms
' that the code uses into SQLite's.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class Connection
    Private cn As SqliteConnection
    Private trans As SqliteTransaction

    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Public Property ConnectionTimeout As Integer = 15

    ' adStateClosed (0) or adStateOpen (1)
    Public ReadOnly Property State As Integer
        Get
            Return If(cn Is Nothing, 0, 1)
        End Get
    End Property

    Public Sub Open(ConnectionString As String)
        Dim cs As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
        Dim archivo As String = CStr(cs("Data Source"))
        If CStr(cs("Provider")).StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) Then
            archivo = Path.Combine(archivo, CStr(cs("Initial Catalog")) & ".db")
        End If
        If Not File.Exists(archivo) Then Throw New FileNotFoundException("No existe la base de datos " & archivo, archivo)
        cn = New SqliteConnection("Data Source=" & archivo & ";Default Timeout=" & ConnectionTimeout)
        cn.Open()
    End Sub

    Public Sub Close()
        cn.Close()
        cn = Nothing
    End Sub

    Public Sub BeginTrans()
        trans = cn.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        trans.Commit()
        trans = Nothing
    End Sub

    Public Sub RollbackTrans()
        trans.Rollback()
        trans = Nothing
    End Sub

    Public Sub Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1)
        RecordsAffected = Comando(CommandText, Nothing).ExecuteNonQuery()
    End Sub

    ' A command on this connection, in its open transaction, with the values bound in order to "?".
    Friend Function Comando(sql As String, valores As IEnumerable(Of Object)) As SqliteCommand
        Dim cmd As SqliteCommand = cn.CreateCommand()
        cmd.CommandText = ASqlite(sql)
        cmd.Transaction = trans
        If valores IsNot Nothing Then
            For Each valor As Object In valores
                ' Dates are stored as text in one form, the one that CONVERT(datetime, ...) becomes.
                If TypeOf valor Is Date Then valor = CDate(valor).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                cmd.Parameters.Add(New SqliteParameter With {.Value = valor})
            Next
        End If
        Return cmd
    End Function

    Private Shared ReadOnly Reescrituras As String(,) = {
        {"^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1"},
        {"\bCONVERT\s*\(\s*datetime\s*,\s*'(\d{4}-\d{2}-\d{2})'\s*,\s*102\s*\)", "'$1 00:00:00'"},
        {"\bISNULL\s*\(", "IFNULL("},
        {"\bDAY\s*\(([^()]*)\)", "CAST(strftime('%d', $1) AS INTEGER)"},
        {"\bMONTH\s*\(([^()]*)\)", "CAST(strftime('%m', $1) AS INTEGER)"},
        {"\bYEAR\s*\(([^()]*)\)", "CAST(strftime('%Y', $1) AS INTEGER)"},
        {"^\s*DELETE\s+(\w+)\s+FROM\s+\1\s*,\s*(\w+)\s+WHERE\s+(.*)$", "DELETE FROM $1 WHERE EXISTS (SELECT 1 FROM $2 WHERE $3)"},
        {"^\s*DELETE\s+(?!FROM\b)(\w+)\s+WHERE\b", "DELETE FROM $1 WHERE"}}

    ' SQL Server's dialect, in the forms that the code uses, turned into SQLite's.
    Friend Shared Function ASqlite(sql As String) As String
        For i As Integer = 0 To Reescrituras.GetLength(0) - 1
            sql = Regex.Replace(sql, Reescrituras(i, 0), Reescrituras(i, 1), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Next
        Return sql
    End Function
End Class
