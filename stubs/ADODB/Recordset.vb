' Stand-in for ADODB.Recordset, Fields and Field (see README): the rows of a query, of a Stream, or
' of another recordset (Clone), held in memory. AddNew and Update write the current row back to the
' table that the query reads FROM; Save writes the rows as DataSet XML with its schema, and Open
' reads that back.
Imports System.Data
Imports System.Text.RegularExpressions

Public Class Recordset
    Friend Nombres As String()
    Friend Tipos As Type()
    Private filas As List(Of Fila)          ' shared with the clones
    Private vista As List(Of Fila)          ' the rows that the filter leaves
    Private pos As Integer
    Private cn As Connection
    Private tabla As String
    Private filtro As Object = ""

    Friend Class Fila
        Public Valores As Object()
        Public Originales As Object()        ' as read from the table; Nothing for a new row
        Public Cambiados As Boolean()
    End Class

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    Friend ReadOnly Property Actual As Fila
        Get
            Return vista(pos)
        End Get
    End Property

    Public Sub Open(Source As Object, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
        filas = New List(Of Fila)
        If TypeOf Source Is Stream Then
            Dim dt As New DataTable
            dt.ReadXml(DirectCast(Source, Stream).Contenido())
            Nombres = dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
            Tipos = dt.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType).ToArray()
            For Each r As DataRow In dt.Rows
                Agregar(r.ItemArray)
            Next
        Else
            Dim cmd As Command = TryCast(Source, Command)
            cn = If(cmd Is Nothing, DirectCast(ActiveConnection, Connection), cmd.ActiveConnection)
            Dim sql As String = If(cmd Is Nothing, CStr(Source), cmd.CommandText)
            tabla = Regex.Match(sql, "\bFROM\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Using lector = If(cmd Is Nothing, cn.Comando(sql, Nothing), cmd.Comando()).ExecuteReader()
                Nombres = Enumerable.Range(0, lector.FieldCount).Select(Function(i) lector.GetName(i)).ToArray()
                Tipos = Enumerable.Range(0, lector.FieldCount).Select(Function(i) lector.GetFieldType(i)).ToArray()
                While lector.Read()
                    Dim valores(lector.FieldCount - 1) As Object
                    lector.GetValues(valores)
                    Agregar(valores)
                End While
            End Using
        End If
        Filter = ""
    End Sub

    Private Sub Agregar(valores As Object())
        filas.Add(New Fila With {.Valores = valores, .Originales = CType(valores.Clone(), Object()), .Cambiados = New Boolean(valores.Length - 1) {}})
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return pos >= vista.Count
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return vista.Count
        End Get
    End Property

    Public Sub MoveNext()
        pos += 1
    End Sub

    Public Sub AddNew(Optional FieldList As Object = Nothing, Optional Values As Object = Nothing)
        Dim nueva As New Fila With {.Valores = Enumerable.Repeat(Of Object)(DBNull.Value, Nombres.Length).ToArray(), .Cambiados = New Boolean(Nombres.Length - 1) {}}
        filas.Add(nueva)
        vista.Add(nueva)
        pos = vista.Count - 1
    End Sub

    ' A new row is INSERTed with the fields that were set; an edited one is written back to the one
    ' row that it was read from, found by all of its original values.
    Public Sub Update(Optional Fields As Object = Nothing, Optional Values As Object = Nothing)
        Dim f As Fila = Actual
        Dim cambiados = Enumerable.Range(0, Nombres.Length).Where(Function(i) f.Cambiados(i)).ToList()
        If cambiados.Count = 0 Then Return
        Dim columnas = cambiados.Select(Function(i) """" & Nombres(i) & """")
        Dim valores = cambiados.Select(Function(i) f.Valores(i)).ToList()
        Dim sql As String
        If f.Originales Is Nothing Then
            sql = "INSERT INTO " & tabla & " (" & String.Join(", ", columnas) & ") VALUES (" & String.Join(", ", cambiados.Select(Function(i) "?")) & ")"
        Else
            sql = "UPDATE " & tabla & " SET " & String.Join(", ", columnas.Select(Function(c) c & " = ?")) &
                  " WHERE rowid = (SELECT rowid FROM " & tabla & " WHERE " & String.Join(" AND ", Nombres.Select(Function(n) """" & n & """ IS ?")) & " LIMIT 1)"
            valores.AddRange(f.Originales)
        End If
        If cn.Comando(sql, valores).ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("No se encontró la fila por actualizar en " & tabla)
        f.Originales = CType(f.Valores.Clone(), Object())
        f.Cambiados = New Boolean(Nombres.Length - 1) {}
    End Sub

    Public Sub Close()
        filas = Nothing
        vista = Nothing
        cn = Nothing
    End Sub

    ' "Campo = 'texto' AND Campo = 15 ...": only the rows that match every part remain, and the cursor
    ' goes to the first. A number compares by value, also against a text field; text ignores case.
    Public Property Filter As Object
        Get
            Return filtro
        End Get
        Set(value As Object)
            filtro = value
            Const Parte As String = "(\w+)\s*=\s*(?:'((?:[^']|'')*)'|(-?[\d.]+))"
            If Not Regex.IsMatch(CStr(value), "^\s*(?:" & Parte & "(?:\s+AND\s+|\s*$))*$", RegexOptions.IgnoreCase) Then Throw New ArgumentException("Filtro no válido: " & CStr(value))
            Dim partes = Regex.Matches(CStr(value), Parte).Cast(Of Match)().ToList()
            vista = filas.Where(Function(f) partes.All(Function(p) Coincide(f.Valores(Fields(p.Groups(1).Value).Indice), p))).ToList()
            pos = 0
        End Set
    End Property

    Private Shared Function Coincide(valor As Object, parte As Match) As Boolean
        If IsDBNull(valor) Then Return False
        If parte.Groups(3).Success Then Return IsNumeric(valor) AndAlso CDbl(valor) = Double.Parse(parte.Groups(3).Value, Globalization.CultureInfo.InvariantCulture)
        Return String.Equals(CStr(valor), parte.Groups(2).Value.Replace("''", "'"), StringComparison.OrdinalIgnoreCase)
    End Function

    ' A second cursor over the same rows, with its own position and filter.
    Public Function Clone(Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified) As Recordset
        Dim copia As Recordset = DirectCast(MemberwiseClone(), Recordset)
        copia.Filter = ""
        Return copia
    End Function

    Public Sub Save(Destination As Stream)
        Dim dt As New DataTable("Recordset")
        For i As Integer = 0 To Nombres.Length - 1
            dt.Columns.Add(Nombres(i), Tipos(i))
        Next
        For Each f As Fila In vista
            dt.Rows.Add(f.Valores)
        Next
        Dim datos As IO.MemoryStream = Destination.Contenido()
        dt.WriteXml(datos, XmlWriteMode.WriteSchema)
    End Sub
End Class

Public Class Fields
    Private ReadOnly rs As Recordset

    Friend Sub New(rs As Recordset)
        Me.rs = rs
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return rs.Nombres.Length
        End Get
    End Property

    ' By position, or by name in any case.
    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            Dim i As Integer = If(TypeOf Index Is String, Array.FindIndex(rs.Nombres, Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase)), CInt(Index))
            If i < 0 OrElse i >= Count Then Throw New ArgumentException("No existe el campo " & CStr(Index))
            Return New Field(rs, i)
        End Get
    End Property
End Class

Public Class Field
    Private ReadOnly rs As Recordset
    Friend ReadOnly Indice As Integer

    Friend Sub New(rs As Recordset, indice As Integer)
        Me.rs = rs
        Me.Indice = indice
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return rs.Nombres(Indice)
        End Get
    End Property

    Public Property Value As Object
        Get
            Return rs.Actual.Valores(Indice)
        End Get
        Set(value As Object)
            rs.Actual.Valores(Indice) = If(value, DBNull.Value)
            rs.Actual.Cambiados(Indice) = True
        End Set
    End Property
End Class
