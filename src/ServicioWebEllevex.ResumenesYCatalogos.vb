' Exposes SOAP web methods that let a branch push daily summaries into the company database and
' pull data back as serialized ADO recordsets. The branch is named by the sucursal header, and
' Validar_Entrada_Sucursal checks it at the start of every method. The three Enviar methods
' deserialize a recordset of days and a recordset of detail rows. For each day they replace that
' branch's rows in one target table inside a per-day transaction, but only while tbl_IngresoVntDet
' has no row for that day with DAplicContab 1 or -1. The Recibir methods each run one query and
' return Nothing when it yields no rows, or else the rows serialized by RsSerializable;
' branch-scoped SQL is built by Comando_Sucursal, which binds sucId to the ? placeholder.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports ADODB
Imports System.Reflection
Imports System.Security.Cryptography

Partial Public Class ServicioWebEllevex
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Replaces, day by day, the branch's rows in tbl_IngAplicacion with the detail rows for that
    ''' day. datos carries one row per day with ANIO, MES and DIA. datosDetalle carries the rows to
    ''' insert, matched to a day by SucId and those same three fields. A null or undeserializable
    ''' summary ends the call before any connection is opened.
    ''' </summary>
    <WebMethod()> <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)>
    Public Function Enviar_Resumen_Ingresos_Aplicaciones_Bancos(datos As Byte(), datosDetalle As Byte()) As Long
        Validar_Entrada_Sucursal()

        If datos Is Nothing Then
            Exit Function
        End If

        Dim rs As Recordset = RsSerializable.DeserializarRs(datos)

        If rs Is Nothing Then
            Exit Function
        End If

        Dim rsD As Recordset = RsSerializable.DeserializarRs(datosDetalle)

        Dim cn As New Connection
        ' One connection serves every day's check, delete and insert, while each transaction
        ' covers a single day, so if a later day fails, days committed in earlier passes stay
        ' written.
        cn = Abrir_Conexion_Empresa()

        'recorre el recordset convertido en tabla
        While Not rs.EOF
            'todos los ingresos
            Dim sqlsel As String = "WHERE SucId = ? AND Fecha = CONVERT(datetime,'" & Format(New DateTime(rs.Fields("ANIO").Value, rs.Fields("MES").Value, rs.Fields("DIA").Value), "yyyy-MM-dd") & "',102) "

            '  valida si ya se aplicó el día completo
            Dim rsVentas As New Recordset
            ' sqlsel puts the date in as a literal built from the summary row, so MES 3 and DIA 5
            ' become 03 and 05 in the yyyy-MM-dd text, while SucId stays the ? parameter bound by
            ' Comando_Sucursal. An impossible combination such as DIA 31 with MES 2 makes the
            ' DateTime constructor throw. TOP 1 is enough here because only the existence of an
            ' applied row matters.
            rsVentas.Open(Comando_Sucursal(cn, "SELECT TOP 1 * FROM tbl_IngresoVntDet " & sqlsel & " AND (DAplicContab = 1 or DAplicContab = -1)"), , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)
            ' EOF here means no detail row for the day is marked applied (DAplicContab 1 or -1),
            ' so bSinAplicar True is what allows the day to be rewritten; a day already posted is
            ' skipped untouched.
            Dim bSinAplicar As Boolean = rsVentas.EOF
            rsVentas.Close()

            If bSinAplicar Then

                Dim bTrans As Boolean
                ' The delete and every insert for the day share this transaction, so a failure
                ' leaves the day's previous rows in place rather than a half-replaced set; bTrans
                ' records whether a rollback is still owed.
                cn.BeginTrans()
                bTrans = True
                Try
                    Ejecutar_Sucursal(cn, "DELETE FROM tbl_IngAplicacion " & sqlsel)
                    Dim rsDestino As New Recordset
                    ' The static, optimistic cursor is what lets AddNew and Update insert through
                    ' this recordset; reselected after the delete in the same transaction, it
                    ' normally comes back empty.
                    rsDestino.Open(Comando_Sucursal(cn, "SELECT * FROM tbl_IngAplicacion " & sqlsel), , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdUnspecified)

                    ' Rows are inserted only when the reselect is empty, so new rows are never
                    ' added next to rows that survived the delete.
                    If rsDestino.EOF Then
                        ' Setting Filter replaces the previous day's filter and moves rsD to the
                        ' first matching detail row, so each day's copy loop starts from its own
                        ' first row. sucId is quoted as text while the date parts are compared as
                        ' numbers.
                        rsD.Filter = String.Format("SucId = '{0}' AND DIA = {1} AND MES = {2} AND ANIO = {3}", sucId, rs.Fields("DIA").Value, rs.Fields("MES").Value, rs.Fields("ANIO").Value)

                        Do Until rsD.EOF

                            ' Each matching detail row becomes one new target row: CopiarRecordset
                            ' fills the pending record and Update writes it inside the open
                            ' transaction.
                            rsDestino.AddNew()

                            CopiarRecordset(rsD, rsDestino)

                            rsDestino.Update()

                            rsD.MoveNext()

                        Loop
                    End If

                    rsDestino.Close()

                    cn.CommitTrans()

                    bTrans = False
                Catch ex As Exception
                    ' The rollback runs only if the transaction is still open. The connection is
                    ' closed here because the closing lines after the loop are skipped once the
                    ' exception is rethrown to the SOAP caller.
                    If bTrans Then
                        cn.RollbackTrans()

                        bTrans = False
                    End If

                    cn.Close()

                    Throw ex
                End Try

            End If

            ' Moves to the next day whether or not this one was written; a day held back by the
            ' applied check keeps its target rows unchanged.
            rs.MoveNext()

        End While

        rs.Close()

        cn.Close()

    End Function

    ''' <summary>
    ''' Same per-day replacement as Enviar_Resumen_Ingresos_Aplicaciones_Bancos, aimed at tbl_Gasto.
    ''' The guard still reads tbl_IngresoVntDet, so a day's expenses stop being rewritten once that
    ''' day's income rows are marked applied.
    ''' </summary>
    <WebMethod(), SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)>
    Public Function Enviar_Resumen_Ingresos_Gastos(datos As Byte(), datosDetalle As Byte()) As Long
        Validar_Entrada_Sucursal()

        If datos Is Nothing Then
            Exit Function
        End If

        Dim rs As Recordset = RsSerializable.DeserializarRs(datos)

        If rs Is Nothing Then
            Exit Function
        End If

        Dim rsD As Recordset = RsSerializable.DeserializarRs(datosDetalle)

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()

        'recorre el recordset convertido en tabla
        While Not rs.EOF
            'todos los ingresos
            Dim sqlsel As String = "WHERE SucId = ? AND Fecha = CONVERT(datetime,'" & Format(New DateTime(rs.Fields("ANIO").Value, rs.Fields("MES").Value, rs.Fields("DIA").Value), "yyyy-MM-dd") & "',102) "

            '  valida si ya se aplicó el día completo
            Dim rsVentas As New Recordset
            rsVentas.Open(Comando_Sucursal(cn, "SELECT TOP 1 * FROM tbl_IngresoVntDet " & sqlsel & " AND (DAplicContab = 1 or DAplicContab = -1)"), , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)
            Dim bSinAplicar As Boolean = rsVentas.EOF
            rsVentas.Close()

            If bSinAplicar Then

                Dim bTrans As Boolean
                cn.BeginTrans()
                bTrans = True
                Try
                    ' Clearing the branch's expenses for the date first makes the filtered detail
                    ' rows the complete set for that day.
                    Ejecutar_Sucursal(cn, "DELETE FROM tbl_Gasto " & sqlsel)

                    Dim rsDestino As New Recordset
                    rsDestino.Open(Comando_Sucursal(cn, "SELECT * FROM tbl_Gasto " & sqlsel), , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdUnspecified)


                    If rsDestino.EOF Then

                        ' The detail filter is rebuilt from the current summary row, matching on
                        ' sucId and the numeric day, month and year.
                        rsD.Filter = String.Format("SucId = '{0}' AND DIA = {1} AND MES = {2} AND ANIO = {3}", sucId, rs.Fields("DIA").Value, rs.Fields("MES").Value, rs.Fields("ANIO").Value)

                        Do Until rsD.EOF

                            rsDestino.AddNew()

                            CopiarRecordset(rsD, rsDestino)

                            rsDestino.Update()

                            rsD.MoveNext()

                        Loop
                    End If


                    rsDestino.Close()

                    cn.CommitTrans()

                    bTrans = False
                Catch ex As Exception
                    If bTrans Then
                        cn.RollbackTrans()

                        bTrans = False
                    End If

                    cn.Close()

                    Throw ex
                End Try

            End If

            rs.MoveNext()

        End While

        rs.Close()

        cn.Close()
    End Function

    ''' <summary>
    ''' Same per-day replacement for withdrawals into tbl_Retiro, held back by the same applied
    ''' check on tbl_IngresoVntDet.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In), WebMethod()>
    Public Function Enviar_Resumen_Ingresos_Retiros(datos As Byte(), datosDetalle As Byte()) As Long
        Validar_Entrada_Sucursal()

        If datos Is Nothing Then
            Exit Function
        End If

        Dim rs As Recordset = RsSerializable.DeserializarRs(datos)

        If rs Is Nothing Then
            Exit Function
        End If

        Dim rsD As Recordset = RsSerializable.DeserializarRs(datosDetalle)

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()


        'recorre el recordset convertido en tabla
        While Not rs.EOF
            'todos los ingresos
            Dim sqlsel As String = "WHERE SucId = ? AND Fecha = CONVERT(datetime,'" & Format(New DateTime(rs.Fields("ANIO").Value, rs.Fields("MES").Value, rs.Fields("DIA").Value), "yyyy-MM-dd") & "',102) "

            '  valida si ya se aplicó el día completo
            Dim rsVentas As New Recordset
            rsVentas.Open(Comando_Sucursal(cn, "SELECT TOP 1 * FROM tbl_IngresoVntDet " & sqlsel & " AND (DAplicContab = 1 or DAplicContab = -1)"), , CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)
            Dim bSinAplicar As Boolean = rsVentas.EOF
            rsVentas.Close()

            If bSinAplicar Then

                Dim bTrans As Boolean
                cn.BeginTrans()
                bTrans = True
                Try
                    Ejecutar_Sucursal(cn, "DELETE FROM tbl_Retiro " & sqlsel)

                    Dim rsDestino As New Recordset
                    rsDestino.Open(Comando_Sucursal(cn, "SELECT * FROM tbl_Retiro " & sqlsel), , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdUnspecified)

                    If rsDestino.EOF Then

                        rsD.Filter = String.Format("SucId = '{0}' AND DIA = {1} AND MES = {2} AND ANIO = {3}", sucId, rs.Fields("DIA").Value, rs.Fields("MES").Value, rs.Fields("ANIO").Value)

                        Do Until rsD.EOF

                            rsDestino.AddNew()

                            CopiarRecordset(rsD, rsDestino)

                            ' CueNumero is set straight from the detail row after the general
                            ' copy, so the target gets the detail row's value for that column
                            ' whatever CopiarRecordset wrote there.
                            rsDestino.Fields("CueNumero").Value = rsD.Fields("CueNumero").Value

                            rsDestino.Update()

                            rsD.MoveNext()

                        Loop

                    End If


                    rsDestino.Close()

                    cn.CommitTrans()

                    bTrans = False
                Catch ex As Exception
                    If bTrans Then
                        cn.RollbackTrans()

                        bTrans = False
                    End If

                    cn.Close()

                    Throw ex
                End Try
            End If

            rs.MoveNext()

        End While

        rs.Close()

        cn.Close()
    End Function

    ''' <summary>
    ''' Returns the branch's income detail reduced by DISTINCT over SucId, Fecha, PolTipo, PolNum,
    ''' PolFecha, DAplicContab and the split day, month and year of both dates, so detail rows that
    ''' agree on all of these collapse to one row.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In), WebMethod()>
    Public Function Recibir_Ingresos_Entradas() As Byte()
        Validar_Entrada_Sucursal()

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New Recordset
            rs.Open(Comando_Sucursal(cn, "SELECT DISTINCT DAY(PolFecha) AS DIAPOL, MONTH(PolFecha) AS MESPOL, YEAR(PolFecha) AS ANIOPOL, DAY(Fecha) AS DIA, MONTH(Fecha) AS MES, YEAR(Fecha) AS ANIO, SucId, Fecha, PolTipo, PolNum, PolFecha, DAplicContab FROM tbl_IngresoVntDet WHERE SucId = ? "), , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)

            ' RecordCount can be trusted here because the cursor is static. An empty result
            ' returns Nothing rather than a serialized empty recordset, and the Finally block
            ' still closes the connection on this early return.
            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If

            Dim buffer() As Byte = RsSerializable.SerializarRs(rs)

            rs.Close()

            ' The value is kept in the function name and returned after the Finally block has
            ' closed the connection.
            Recibir_Ingresos_Entradas = buffer
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
        Return Recibir_Ingresos_Entradas
    End Function

    ''' <summary>
    ''' Returns all of tbl_CatAsienCont serialized, or Nothing when empty. The SQL goes straight to
    ''' rs.Open without the SucId parameter, so every branch receives the same rows.
    ''' </summary>
    <WebMethod()> <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)>
    Public Function Recibir_Claves_Movimientos() As Byte()
        Validar_Entrada_Sucursal()

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New Recordset
            rs.Open("SELECT * FROM  tbl_CatAsienCont ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)

            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If

            Dim buffer() As Byte = RsSerializable.SerializarRs(rs)

            rs.Close()

            Recibir_Claves_Movimientos = buffer
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
        Return Recibir_Claves_Movimientos
    End Function

    ''' <summary>
    ''' Same read-all pattern over tbl_NominaPD, not filtered by branch; Nothing when the table is
    ''' empty.
    ''' </summary>
    <WebMethod()> <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)>
    Public Function Recibir_Percepciones_Deducciones() As Byte()
        Validar_Entrada_Sucursal()

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New Recordset
            rs.Open("SELECT * FROM  tbl_NominaPD ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)

            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If

            Dim buffer() As Byte = RsSerializable.SerializarRs(rs)

            rs.Close()

            Recibir_Percepciones_Deducciones = buffer
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
        Return Recibir_Percepciones_Deducciones
    End Function

    ''' <summary>
    ''' Same read-all pattern over tblCatMarcas; Nothing when the table is empty.
    ''' </summary>
    <WebMethod()> <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)>
    Public Function Recibir_Marcas() As Byte()
        Validar_Entrada_Sucursal()

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New Recordset
            rs.Open("SELECT * FROM  tblCatMarcas ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)

            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If

            Dim buffer() As Byte = RsSerializable.SerializarRs(rs)

            rs.Close()

            Recibir_Marcas = buffer
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
        Return Recibir_Marcas
    End Function

    ''' <summary>
    ''' Same read-all pattern over tblCatAtributos; Nothing when the table is empty.
    ''' </summary>
    <WebMethod()> <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)>
    Public Function Recibir_Atributos() As Byte()
        Validar_Entrada_Sucursal()

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New Recordset
            rs.Open("SELECT * FROM  tblCatAtributos ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)

            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If

            Dim buffer() As Byte = RsSerializable.SerializarRs(rs)

            rs.Close()

            Recibir_Atributos = buffer
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
        Return Recibir_Atributos
    End Function

    ''' <summary>
    ''' Same read-all pattern over tblCatCuentas; Nothing when the table is empty.
    ''' </summary>
    <WebMethod()> <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)>
    Public Function Recibir_Catalogo_Cuentas() As Byte()
        Validar_Entrada_Sucursal()

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New Recordset
            rs.Open("SELECT * FROM  tblCatCuentas ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)

            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If

            Dim buffer() As Byte = RsSerializable.SerializarRs(rs)

            rs.Close()

            Recibir_Catalogo_Cuentas = buffer
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
        Return Recibir_Catalogo_Cuentas

    End Function

    ''' <summary>
    ''' Same read-all pattern over TBLSALDOS, returning every row regardless of branch; Nothing when
    ''' the table is empty.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In), WebMethod()>
    Public Function Recibir_Saldos_Cuentas() As Byte()
        Validar_Entrada_Sucursal()

        Dim cn As New Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New Recordset
            rs.Open("SELECT * FROM  TBLSALDOS  ", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, CommandTypeEnum.adCmdUnspecified)

            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If

            Dim buffer() As Byte = RsSerializable.SerializarRs(rs)

            rs.Close()

            Recibir_Saldos_Cuentas = buffer
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try

        Return Recibir_Saldos_Cuentas
    End Function

    ''' <summary>
    ''' Builds a text command on cn with exactly one appended parameter. The SQL passed in therefore
    ''' carries a single ? placeholder for SucId, as every branch-scoped query here does.
    ''' </summary>
    Private Function Comando_Sucursal(cn As Connection, sql As String) As Command
        ' A null sucId is bound as an empty string.
        Dim valor As String = If(sucId, String.Empty)
        Dim cmd As New Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        cmd.CommandType = CommandTypeEnum.adCmdText
        ' The declared size is at least 1, so an empty value still forms a variable-length
        ' parameter of nonzero size.
        cmd.Parameters.Append(cmd.CreateParameter("SucId", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, valor.Length), valor))
        Return cmd
    End Function

    ''' <summary>
    ''' The affected-row count is not asked for; callers only rely on the statement
    ''' either running or throwing.
    ''' </summary>
    Private Sub Ejecutar_Sucursal(cn As Connection, sql As String)
        ' Execute gets no parameter array, so the SucId value appended by Comando_Sucursal is the
        ' one the statement uses.
        Comando_Sucursal(cn, sql).Execute(, , CommandTypeEnum.adCmdText)
    End Sub

End Class
