Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test gets a folder of its own, with BDAcceso.mdb (branch 1 of company 1 registered, Clave
' "clave"), the database of company 1 for 2026 and CONTABLE\001-2026\ArchPolizas, all from the shipped
' schema; My.Settings points there.
Public MustInherit Class Prueba
    Protected Const Suc As String = "001.001.000.000"
    Protected ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "fenlenia-" & Guid.NewGuid().ToString("N")) & "/"
    Protected ReadOnly Cabecera As New Informacion_Sucursal With {.Id_Sucursal = 1, .Clave = "clave", .Empresa = 1, .Anio = 2026}

    Protected Sub New()
        Dim esquemas As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Prueba).Assembly.CodeBase).LocalPath), "../../../../../src/App_Data/")
        Directory.CreateDirectory(Carpeta & "CONTABLE/001-2026/ArchPolizas")
        Sql(File.ReadAllText(esquemas & "BDAcceso.sql") & "INSERT INTO tblSucursal VALUES (1, 1, 'clave');", "BDAcceso.mdb")
        Sql(File.ReadAllText(esquemas & "Empresa.sql"))
        For Each ajuste In {"UbicacionConffya", "UbicacionBaseSucursales", "SQLServerServidor"}
            Global.FenleNia.My.MySettings.Default(ajuste) = Carpeta
        Next
    End Sub

    Protected Function Conffya() As ServicioWebConffya
        Return New ServicioWebConffya With {.sucursal = Cabecera}
    End Function

    Protected Function Ellevex() As ServicioWebEllevex
        Return New ServicioWebEllevex With {.sucursal = Cabecera}
    End Function

    ' Runs SQL on the company database (or another file of the folder); gives the first value it reads.
    Protected Function Sql(consulta As String, Optional archivo As String = "CON0012026.db") As Object
        Using cn As New SqliteConnection("Data Source=" & Carpeta & archivo)
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = consulta
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' A recordset as a branch sends it: DataSet XML with its schema; the first row gives the types.
    Protected Shared Function Datos(columnas As String, ParamArray filas As Object()()) As Byte()
        Dim dt As New DataTable("Recordset")
        Dim nombres = columnas.Split(","c)
        For i = 0 To nombres.Length - 1
            dt.Columns.Add(nombres(i), If(IsDBNull(filas(0)(i)), GetType(String), filas(0)(i).GetType()))
        Next
        For Each fila In filas
            dt.Rows.Add(fila)
        Next
        Dim ms As New MemoryStream
        dt.WriteXml(ms, XmlWriteMode.WriteSchema)
        Return ms.ToArray()
    End Function

    Protected Shared Function Tabla(datos As Byte()) As DataTable
        Dim dt As New DataTable
        dt.ReadXml(New MemoryStream(datos))
        Return dt
    End Function

    ' The values of an expression over the rows of a table of the company database, sorted, joined by ",".
    Protected Function Valores(expresion As String, tabla As String) As String
        Return CStr(Sql("SELECT IFNULL(group_concat(IFNULL(v, 'NULL')), '') FROM (SELECT " & expresion & " AS v FROM " & tabla & " ORDER BY 1)"))
    End Function

    ' The values of a column of a downloaded recordset, in their order, joined by ",".
    Protected Shared Function Columna(datos As Byte(), nombre As String) As String
        Return String.Join(",", Tabla(datos).Rows.Cast(Of DataRow).Select(Function(r) r(nombre)))
    End Function
End Class
