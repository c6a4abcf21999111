Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports ADODB
Imports System.Data.OleDb
Imports System.Math

Partial Public Class ServicioWebEllevex
    Inherits System.Web.Services.WebService

#Region "Informacion de Bancos"

#Region "Enviar Cheques y Transferencias"

    ''' <summary>
    ''' Replaces the stored file rows of each uploaded cheque. For each distinct
    ''' CHQBANID/CHQBANNOCUE/NOCHEQUE key it deletes that cheque's TBL_CHEQUEARCH rows and inserts
    ''' all uploaded rows for it, with one transaction per cheque. The result is never assigned, so
    ''' the function returns 0 on every path that doesn't throw.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_ChequesTransferencias_Archivos(ByVal datos As Byte()) As Long

        Dim rs As ADODB.Recordset
        Dim rsArchivos As ADODB.Recordset
        Dim ChqBanId As String
        Dim ChqBanNoCue As String
        Dim NoCheque As String
        Dim Cn As ADODB.Connection


        ' Must run first, because it validates the sucursal header and sets sucId, which every
        ' statement below uses to limit rows to the calling branch.
        Validar_Entrada_Sucursal()
        If (datos Is Nothing) Then
            Exit Function
        End If


        rs = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then
            Exit Function
        End If

        ' The clone reads the same rows with its own cursor and filter, so filtering it for one
        ' cheque neither moves nor narrows rs, which drives the outer loop.
        rsArchivos = rs.Clone(ADODB.LockTypeEnum.adLockUnspecified)
        Cn = Abrir_Conexion_Empresa()

        ChqBanId = ""
        ChqBanNoCue = ""
        NoCheque = ""
        ' The three key variables start empty, so the first row always starts a cheque. A later
        ' row with the same key as the previous row is skipped, because the filtered clone has
        ' already copied it. If a cheque's rows are not adjacent, that cheque is deleted and
        ' reinserted again and ends up with the same rows.
        While Not rs.EOF
            ' buscar el recordset con el cheque que se está anotando....
            ' recorrer los recordsets buscando los campos clave ChqBanId, ChqBanNoCue y NoCheque


            If (ChqBanId <> rs.Fields("CHQBANID").Value Or ChqBanNoCue <> rs.Fields("CHQBANNOCUE").Value _
                     Or NoCheque <> rs.Fields("NOCHEQUE").Value) Then

                ChqBanId = rs.Fields("CHQBANID").Value
                ChqBanNoCue = rs.Fields("CHQBANNOCUE").Value
                NoCheque = rs.Fields("NOCHEQUE").Value

                ' A failure rolls back only the current cheque, and cheques committed earlier in
                ' the loop stay saved.
                Cn.BeginTrans()
                Dim _rollback As Boolean = True
                Dim rsDestino As ADODB.Recordset

                Try
                    ' borrar el registro en tbl_chequearch
                    Cn.Execute("DELETE FROM TBL_CHEQUEARCH WHERE SucId = '" & SqlTexto(sucId) & "' and CHQBANID = '" & SqlTexto(ChqBanId) & "' and CHQBANNOCUE = '" & SqlTexto(ChqBanNoCue) & "' and NOCHEQUE = '" & SqlTexto(NoCheque) & "'", , CommandTypeEnum.adCmdText)

                    ' los registros del cheque que se está anotando....
                    rsArchivos.Filter = "SucId = '" & sucId & "' and CHQBANID = '" & ChqBanId & "' and CHQBANNOCUE = '" & ChqBanNoCue & "' and NOCHEQUE = '" & NoCheque & "'"

                    ' grabar los datos del rs en tbl_chequearch....
                    rsDestino = New ADODB.Recordset
                    ' After the delete this select finds no rows; it is opened with an optimistic
                    ' lock only so AddNew and Update can insert. The rows come from rsArchivos,
                    ' whose filter also requires SucId to equal the validated sucId, so uploaded
                    ' rows that carry another SucId are not copied.
                    rsDestino.Open("SELECT * FROM TBL_CHEQUEARCH WHERE SucId = '" & SqlTexto(sucId) & "' and CHQBANID = '" & SqlTexto(ChqBanId) & "' and CHQBANNOCUE = '" & SqlTexto(ChqBanNoCue) & "' and NOCHEQUE = '" & SqlTexto(NoCheque) & "'", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                    While Not rsArchivos.EOF()
                        rsDestino.AddNew()
                        CopiarRecordset(rsArchivos, rsDestino)
                        rsDestino.Update()
                        rsArchivos.MoveNext()
                    End While
                    rsDestino.Close()
                    Cn.CommitTrans()
                    _rollback = False
                Catch ex As Exception
                    ' ROLLBACK
                    If _rollback Then
                        ' _rollback is cleared after the commit, so RollbackTrans runs only while
                        ' the transaction is still open.
                        Cn.RollbackTrans()
                        _rollback = False
                    End If
                    ' No Finally covers this loop, so the connection is closed here before the
                    ' error is rethrown.
                    Cn.Close()
                    Throw ex
                End Try
            End If
            rs.MoveNext()
        End While
        rs.Close()
        Cn.Close()

    End Function

#End Region

#Region "Recibir Cheques y Transferencias"

    ''' <summary>
    ''' Returns every cheque or transfer of the branch, serialized with RsSerializable. Each row has
    ''' its key fields, the posting date split into day, month and year, and the posting and cancel
    ''' flags.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Cheques_Transferencias() As Byte()

        Dim rs As New ADODB.Recordset
        Dim Cn As New ADODB.Connection
        Dim selectHechos As String

        Validar_Entrada_Sucursal()
        Cn = Abrir_Conexion_Empresa()

        Try

            selectHechos = "SELECT DAY(PolFecha) AS DIAPOL, MONTH(PolFecha) AS MESPOL, YEAR(PolFecha) AS ANIOPOL, SucId, TipoEgreso, ChqBanId, " & _
                "ChqBanNoCue, NoCheque, PolFecha, PolTipo, PolNum, DAplicContab, DCancel FROM tbl_Cheque " & _
                "WHERE SucId = '" & SqlTexto(sucId) & "' "
            rs.Open(selectHechos, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

            ' An empty result returns Nothing rather than an empty array.
            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            Else
                Recibir_Cheques_Transferencias = RsSerializable.SerializarRs(rs)
                rs.Close()
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' CERRAR
            Cn.Close()

        End Try

    End Function

#End Region

#Region "Enviar Cargos Abonos Bancarios"

    ''' <summary>
    ''' Stores each uploaded bank charge or credit by NoDoc, each in its own transaction. Unposted
    ''' rows are deleted first. If a row is still there it is posted, and the incoming header and
    ''' details are skipped. Otherwise the header is inserted and its detail rows replace the stored
    ''' ones. Returns 0 unless it throws.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Cargos_Abonos_Bancarios(ByVal datos As Byte(), ByVal datosDetalle As Byte()) As Long

        Dim rs As ADODB.Recordset
        Dim rs_Temp As ADODB.Recordset
        Dim rs_TempD As ADODB.Recordset
        Dim Cn As ADODB.Connection

        Validar_Entrada_Sucursal()
        If (datos Is Nothing) Then
            Exit Function
        End If

        rs = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then
            Exit Function
        End If
        rs_TempD = RsSerializable.DeserializarRs(datosDetalle)

        Cn = Abrir_Conexion_Empresa()
        ' rs_Temp is reused for every header row, which is why it is closed before each commit;
        ' the next Open needs it closed.
        rs_Temp = New ADODB.Recordset

        While Not rs.EOF

            Cn.BeginTrans()
            Dim _rollback As Boolean = True
            Try

                ' borrar el registro en tbl_RetDep_Banco
                Cn.Execute("DELETE FROM tbl_RetDep_Banco WHERE (DAplicContab is NULL or DAplicContab = 0) and SucId = '" & SqlTexto(sucId) & "' and NoDoc = '" & SqlTexto(rs.Fields("NoDoc").Value) & "'", , CommandTypeEnum.adCmdText)

                ' grabar los datos del rs en tbl_RetDep_Banco....
                rs_Temp.Open("SELECT * FROM tbl_RetDep_Banco WHERE SucId = '" & SqlTexto(sucId) & "' and NoDoc = '" & SqlTexto(rs.Fields("NoDoc").Value) & "'", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                ' EOF means no posted copy exists, so the upload is inserted.
                If rs_Temp.EOF Then
                    rs_Temp.AddNew()
                    CopiarRecordset(rs, rs_Temp)
                    ' SucId is overwritten with the validated branch, so the header is stored
                    ' under the caller's branch whatever the upload carried.
                    rs_Temp.Fields("SucId").Value = sucId
                    rs_Temp.Update()


                    ' The filter compares NoDoc without quotes, so the match is numeric. It also
                    ' requires the detail rows' SucId to equal the validated sucId.
                    rs_TempD.Filter = "SucId = '" & sucId & "' and NoDoc = " & rs.Fields("NoDoc").Value

                    ' Clearing this document's stored detail lines before the insert loop means a
                    ' resend replaces them rather than adding to them.
                    Cn.Execute("DELETE FROM tbl_RetDep_BancoDet WHERE SucId = '" & SqlTexto(sucId) & "' and NoDoc = '" & SqlTexto(rs.Fields("NoDoc").Value) & "'", , CommandTypeEnum.adCmdText)

                    ' grabar los datos del rs en tbl_RetDep_BancoDet....
                    Dim rs_TempDet As New ADODB.Recordset()
                    rs_TempDet.Open("SELECT * FROM tbl_RetDep_BancoDet WHERE SucId = '" & SqlTexto(sucId) & "' and NoDoc = '" & SqlTexto(rs.Fields("NoDoc").Value) & "'", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                    While Not rs_TempD.EOF()

                        rs_TempDet.AddNew()
                        CopiarRecordset(rs_TempD, rs_TempDet)
                        rs_TempDet.Update()
                        rs_TempD.MoveNext()
                    End While
                    rs_TempDet.Close()

                End If

                rs_Temp.Close()
                Cn.CommitTrans()
                _rollback = False
            Catch ex As Exception
                ' ROLLBACK
                If _rollback Then
                    Cn.RollbackTrans()
                    _rollback = False
                End If
                Cn.Close()
                Throw ex
            End Try
            rs.MoveNext()
        End While
        rs.Close()
        Cn.Close()

    End Function

#End Region

#Region "Enviar Estados de Cuenta Bancarios"

    ''' <summary>
    ''' Upserts each monthly statement header keyed by IDBANCO, CHQBANNOCUE, MES and ANIO, and syncs
    ''' its movements by Consecutivo, with one transaction per header. Unlike the other uploads,
    ''' existing rows are overwritten rather than skipped. Returns 0 unless it throws.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_EdoCuenta_Bancarios(ByVal datos As Byte(), ByVal datosDetalle As Byte()) As Long

        Dim rs As ADODB.Recordset
        Dim rs_Temp As ADODB.Recordset
        Dim rs_TempD As ADODB.Recordset
        Dim Cn As ADODB.Connection

        Validar_Entrada_Sucursal()
        If (datos Is Nothing) Then
            Exit Function
        End If

        rs = RsSerializable.DeserializarRs(datos)

        If rs Is Nothing Then
            Exit Function
        End If
        rs_TempD = RsSerializable.DeserializarRs(datosDetalle)

        Cn = Abrir_Conexion_Empresa()
        rs_Temp = New ADODB.Recordset

        While Not rs.EOF
            Cn.BeginTrans()
            Dim _rollback As Boolean = True
            Try

                rs_Temp.Open("SELECT * FROM TblCuentaBanG WHERE IDBANCO = '" & SqlTexto(rs.Fields("IDBANCO").Value) & "' and CHQBANNOCUE = '" & SqlTexto(rs.Fields("CHQBANNOCUE").Value) & "' and MONTH(FECHAMOV) = '" & SqlTexto(rs.Fields("MES").Value) & "' and YEAR(FECHAMOV) = '" & SqlTexto(rs.Fields("ANIO").Value) & "'", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                ' An existing header is updated in place and a missing one is inserted; either way
                ' CopiarRecordset writes the uploaded values onto the current row.
                If rs_Temp.EOF Then
                    rs_Temp.AddNew()
                End If
                CopiarRecordset(rs, rs_Temp)
                rs_Temp.Update()

                ' MES and ANIO are compared unquoted, as numbers, against the detail recordset's
                ' own MES and ANIO columns.
                rs_TempD.Filter = "IDBANCO = '" & rs.Fields("IDBANCO").Value & "' and CHQBANNOCUE = '" & rs.Fields("CHQBANNOCUE").Value & "' and MES = " & rs.Fields("MES").Value & " and ANIO = " & rs.Fields("ANIO").Value
                ' Mark and sweep: this clears ACT on every stored movement of the month, each
                ' incoming movement then sets ACT = 1, and the later delete removes rows still
                ' null. Example: stored consecutivos 1, 2, 3 and an upload of 1, 3 leave 2 with
                ' ACT null, so 2 is deleted unless CONCILIA holds a value.
                Cn.Execute("UPDATE TblCuentaBanD SET ACT = NULL WHERE IDBANCO = '" & SqlTexto(rs.Fields("IDBANCO").Value) & "' and CHQBANNOCUE = '" & SqlTexto(rs.Fields("CHQBANNOCUE").Value) & "' and MONTH(FECHAMOV) = '" & SqlTexto(rs.Fields("MES").Value) & "' and YEAR(FECHAMOV) = '" & SqlTexto(rs.Fields("ANIO").Value) & "'", , CommandTypeEnum.adCmdText)


                Dim rs_TempDet As New ADODB.Recordset()
                While Not rs_TempD.EOF()
                    ' Opened once per movement and closed at the end of each pass, because the
                    ' same recordset object is reused for the next Consecutivo.
                    rs_TempDet.Open("SELECT * FROM TblCuentaBanD WHERE IDBANCO = '" & SqlTexto(rs.Fields("IDBANCO").Value) & "' and CHQBANNOCUE = '" & SqlTexto(rs.Fields("CHQBANNOCUE").Value) & "' and MONTH(FECHAMOV) = '" & SqlTexto(rs.Fields("MES").Value) & "' and YEAR(FECHAMOV) = '" & SqlTexto(rs.Fields("ANIO").Value) & "' and Consecutivo = '" & SqlTexto(rs_TempD.Fields("Consecutivo").Value) & "'", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

                    If rs_TempDet.EOF Then
                        rs_TempDet.AddNew()
                    End If
                    CopiarRecordset(rs_TempD, rs_TempDet)
                    ' ACT is set after the copy, so the mark holds whatever ACT value the uploaded
                    ' row carried.
                    rs_TempDet.Fields("ACT").Value = 1
                    rs_TempDet.Update()
                    rs_TempDet.Close()
                    rs_TempD.MoveNext()
                End While

                '  Se eliminan de la tabla TblCuentaBanD los movimientos del mes que ya no vienen en el estado de cuenta
                '  y que no están conciliados.

                Cn.Execute("DELETE TblCuentaBanD WHERE ACT IS NULL and ISNULL(CONCILIA,'') ='' and IDBANCO = '" & SqlTexto(rs.Fields("IDBANCO").Value) & "' and CHQBANNOCUE = '" & SqlTexto(rs.Fields("CHQBANNOCUE").Value) & "' and MONTH(FECHAMOV) = '" & SqlTexto(rs.Fields("MES").Value) & "' and YEAR(FECHAMOV) = '" & SqlTexto(rs.Fields("ANIO").Value) & "'", , CommandTypeEnum.adCmdText)
                rs_Temp.Close()
                Cn.CommitTrans()
                _rollback = False
            Catch ex As Exception
                ' ROLLBACK
                If _rollback Then
                    Cn.RollbackTrans()
                    _rollback = False
                End If
                Cn.Close()
                Throw ex
            End Try
            rs.MoveNext()
        End While
        rs.Close()
        Cn.Close()

    End Function

#End Region

#Region "Recibir Cargos Abonos Bancarios"

    ''' <summary>
    ''' Returns only the branch's posted charges and credits (DAplicContab = 1), serialized, or
    ''' Nothing if there are none.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Cargos_Abonos_Bancarios() As Byte()

        Dim rs As New ADODB.Recordset
        Dim Cn As New ADODB.Connection
        Dim selectHechos As String

        Validar_Entrada_Sucursal()
        Cn = Abrir_Conexion_Empresa()

        Try

            selectHechos = "SELECT DAY(PolFecha) AS DIAPOL, MONTH(PolFecha) AS MESPOL, YEAR(PolFecha) AS ANIOPOL, " & _
                           "SucId, NoDoc, PolFecha, PolTipo, PolNum, DAplicContab, DCancel FROM tbl_RetDep_Banco " & _
                           "WHERE DAplicContab = 1 and  SucId = '" & SqlTexto(sucId) & "' "
            rs.Open(selectHechos, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            Else
                Recibir_Cargos_Abonos_Bancarios = RsSerializable.SerializarRs(rs)
                rs.Close()
            End If


        Catch ex As Exception
            Throw ex
        Finally
            ' CERRAR
            Cn.Close()

        End Try

    End Function

#End Region

#Region "Enviar Traspasos Entre Bancos "

    ''' <summary>
    ''' Follows the same flow as the bank charges (delete unposted, then insert if absent) but for
    ''' tbl_Traspasos and with no detail rows. A posted transfer is skipped. Returns 0 unless it
    ''' throws.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Traspasos_Entre_Bancos(ByVal datos As Byte()) As Long

        Dim rs As ADODB.Recordset
        Dim rs_Temp As ADODB.Recordset
        Dim Cn As ADODB.Connection

        Validar_Entrada_Sucursal()
        If (datos Is Nothing) Then
            Exit Function
        End If

        rs = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then
            Exit Function
        End If

        Cn = Abrir_Conexion_Empresa()
        rs_Temp = New ADODB.Recordset

        While Not rs.EOF

            Cn.BeginTrans()
            Dim _rollback As Boolean = True
            Try

                ' borrar el registro en tbl_Traspasos
                Cn.Execute("DELETE FROM tbl_Traspasos WHERE (DAplicContab is NULL or DAplicContab = 0) and SucId = '" & SqlTexto(sucId) & "' and NoDoc = '" & SqlTexto(rs.Fields("NoDoc").Value) & "'", , CommandTypeEnum.adCmdText)

                ' grabar los datos del rs en tbl_Traspasos....
                rs_Temp.Open("SELECT * FROM tbl_Traspasos WHERE SucId = '" & SqlTexto(sucId) & "' and NoDoc = '" & SqlTexto(rs.Fields("NoDoc").Value) & "'", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                If rs_Temp.EOF Then
                    rs_Temp.AddNew()
                    CopiarRecordset(rs, rs_Temp)
                    rs_Temp.Fields("SucId").Value = sucId
                    rs_Temp.Update()
                End If

                rs_Temp.Close()
                Cn.CommitTrans()
                _rollback = False
            Catch ex As Exception
                ' ROLLBACK
                If _rollback Then
                    Cn.RollbackTrans()
                    _rollback = False
                End If
                Cn.Close()
                Throw ex
            End Try
            rs.MoveNext()
        End While
        rs.Close()
        Cn.Close()

    End Function

#End Region

#Region "Enviar XmlCFDI"

    ''' <summary>
    ''' Upserts each uploaded row into TBL_ARCHING by REFERENCIA and NODET. No transaction is used,
    ''' so rows written before an error stay saved. Finally closes the connection on every path.
    ''' </summary>
    <WebMethod()> _
     <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_DocumentosXMLCFDI(ByVal datos As Byte()) As Long

        Dim _rs As ADODB.Recordset
        Dim _cn As ADODB.Connection

        Dim _sql As String

        Validar_Entrada_Sucursal()
        If (datos Is Nothing) Then
            Exit Function
        End If

        _rs = RsSerializable.DeserializarRs(datos)
        If _rs Is Nothing Then
            Exit Function
        End If

        _cn = Abrir_Conexion_Empresa()

        Try

            ' One recordset object serves every row. It is closed after each Update so the next
            ' Open can reuse it.
            Dim _rsTempDet As New ADODB.Recordset()

            While Not _rs.EOF
                _sql = "SELECT * FROM TBL_ARCHING WHERE SUCID = '" & SqlTexto(sucId) & "' AND REFERENCIA ='" & SqlTexto(_rs.Fields("REFERENCIA").Value) & "' AND NODET= '" & SqlTexto(_rs.Fields("NODET").Value) & "'"

                _rsTempDet.Open(_sql, _cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
                If _rsTempDet.EOF Then
                    _rsTempDet.AddNew()
                End If

                CopiarRecordsetArching(_rs, _rsTempDet)
                ' SUCID is set after the copy, so the validated branch replaces whatever SUCID the
                ' upload carried.
                _rsTempDet.Fields("SUCID").Value = sucId

                _rsTempDet.Update()
                _rsTempDet.Close()
                _rs.MoveNext()
            End While

            _rs.Close()


        Catch ex As Exception
            Throw ex
        Finally
            _cn.Close()

        End Try
        
    End Function

#End Region

#Region "Recibir Traspasos Entre Bancos"

    ''' <summary>
    ''' Returns every transfer of the branch whatever its posting status, with the posting date
    ''' split into day, month and year, or Nothing when there are none.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Traspasos_Entre_Bancos() As Byte()

        Dim rs As New ADODB.Recordset
        Dim Cn As New ADODB.Connection
        Dim selectHechos As String

        Validar_Entrada_Sucursal()
        Cn = Abrir_Conexion_Empresa()

        Try

            selectHechos = "SELECT DAY(PolFecha) AS DIAPOL, MONTH(PolFecha) AS MESPOL, YEAR(PolFecha) AS ANIOPOL, " & _
                           "SucId, NoDoc, PolFecha, PolTipo, PolNum, DAplicContab FROM tbl_Traspasos " & _
                           "WHERE SucId = '" & SqlTexto(sucId) & "' "
            rs.Open(selectHechos, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            Else
                Recibir_Traspasos_Entre_Bancos = RsSerializable.SerializarRs(rs)
                rs.Close()
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' CERRAR
            Cn.Close()

        End Try

    End Function

#End Region

#End Region

    ' Duplica las comillas simples de un valor para usarlo dentro de una literal SQL
    Private Shared Function SqlTexto(ByVal valor As Object) As String
        ' Concatenating "" turns Nothing and DBNull into an empty string, so a null field becomes
        ' the empty literal ''.
        Return Replace(valor & "", "'", "''")
    End Function

End Class
