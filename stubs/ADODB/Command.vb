' Stand-in for ADODB.Command and its Parameters (see README): SQL text whose "?" markers take the
' appended parameters' values in order, run on the command's connection.

Public Class Command
    Public Property ActiveConnection As Connection
    Public Property CommandText As String
    Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdUnspecified
    Public ReadOnly Property Parameters As New Parameters

    Public Function CreateParameter(Name As String, Type As DataTypeEnum, Direction As ParameterDirectionEnum, Size As Integer, Value As Object) As Parameter
        Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
    End Function

    ' Parameters, when it is an array, gives the values in place of the appended parameters'.
    Public Sub Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional Options As Integer = -1)
        RecordsAffected = Comando(TryCast(Parameters, Object())).ExecuteNonQuery()
    End Sub

    Friend Function Comando(Optional valores As Object() = Nothing) As Mono.Data.Sqlite.SqliteCommand
        Return ActiveConnection.Comando(CommandText, If(valores, Parameters.Valores))
    End Function
End Class

Public Class Parameters
    Private ReadOnly lista As New List(Of Parameter)

    Public Sub Append(Parameter As Parameter)
        lista.Add(Parameter)
    End Sub

    Friend Function Valores() As Object()
        Return lista.Select(Function(p) p.Value).ToArray()
    End Function
End Class

Public Class Parameter
    Public Property Name As String
    Public Property Type As DataTypeEnum
    Public Property Direction As ParameterDirectionEnum
    Public Property Size As Integer
    Public Property Value As Object
End Class
