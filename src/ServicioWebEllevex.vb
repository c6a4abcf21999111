Imports System.Web.Services
Imports System.Web.Services.Protocols

Partial Public Class ServicioWebEllevex
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' ASP.NET fills this public field from the inbound SOAP header named "sucursal" before each
    ''' web method whose SoapHeader attribute names it; the field name must stay equal to that
    ''' string.
    ''' </summary>
    Public sucursal As Informacion_Sucursal
    ''' <summary>
    ''' Branch key placed in every SQL WHERE clause and every recordset Filter below, so each delete
    ''' and each insert only touches rows of one branch.
    ''' </summary>
    Private sucId As String

    ''' <summary>
    ''' Takes three serialized recordsets: header rows for tbl_IngresoVntDet, origin rows for
    ''' tbl_IngOrigen and payment rows for tbl_IngFormaPago. It replaces the unapplied,
    ''' non-collection documents of every day present in the headers.
    ''' </summary>
    <WebMethod(), SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Ingresos_Entradas(ByVal datos() As Byte, ByVal datosDetalle() As Byte, ByVal datosDetalle2() As Byte) As Long
        ' Runs before any payload is read, so branch checks come ahead of any database work.
        Validar_Entrada_Sucursal()

        ' An empty payload, or one that does not deserialize into a recordset, ends the call
        ' before a connection is opened.
        If datos Is Nothing Then Exit Function

        Dim rs As ADODB.Recordset = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then Exit Function

        Dim rsDetalle As ADODB.Recordset = RsSerializable.DeserializarRs(datosDetalle)
        Dim rsDetalle2 As ADODB.Recordset = RsSerializable.DeserializarRs(datosDetalle2)

        Dim cnn As ADODB.Connection = New ADODB.Connection

        ' Every statement below runs on this one connection, so all of them fall inside the
        ' transaction started on it.
        cnn = Abrir_Conexion_Empresa()

        ' The deletes of the days sent and the rows that replace them are one transaction, so a
        ' failure anywhere leaves those days as they were.
        cnn.BeginTrans()
        ' Cleared right after the commit, so the Catch only rolls back a transaction that is still
        ' open.
        Dim enTrans As Boolean = True
        Try
            Dim da As New System.Data.OleDb.OleDbDataAdapter
            Dim dt As New DataTable
            ' Reads a clone of rs into the DataTable, so the cursor of rs itself is not moved by
            ' this read and the header loop below walks rs separately.
            da.Fill(dt, rs.Clone(ADODB.LockTypeEnum.adLockUnspecified))

            ' Gives one entry per distinct day among the headers. For example, three headers where
            ' two share one day and one has another day give two entries, and the purge loop below
            ' runs twice.
            Dim dias = From r In dt _
                       Group By Fecha = CType(r.Item("FECHA"), DateTime), Mes = CInt(r.Item("MES")), Dia = CInt(r.Item("DIA")), Anio = CInt(r.Item("ANIO")) _
                            Into Group _
                       Select (New With {Fecha, Mes, Dia, Anio})

            Dim oSQL As String = ""
            Dim _where As String = ""

            For Each i In dias
                ' For one day, this matches live headers of this branch (ACT = '1') that are not
                ' applied in accounting and are not collection documents. The date is written as
                ' yyyy-MM-dd and read back by CONVERT style 102.
                _where = "tbl_IngresoVntDet.SucId = '" & sucId & "'" & _
                    " AND tbl_IngresoVntDet.Fecha = " & _
                    "CONVERT(datetime, '" & Format(New Date(i.Anio, i.Mes, i.Dia), "yyyy-MM-dd") & "',102)" & _
                    " AND (ISNULL(tbl_IngresoVntDet.DAplicContab,0) = 0)" & _
                    " AND (ISNULL(tbl_IngresoVntDet.DOCCOBRANZA,0) = 0)" & _
                    " AND tbl_IngresoVntDet.ACT = '1' "
                ' Children are deleted through a join on the header table. They must go before
                ' their headers, because once the headers are gone the join finds nothing and the
                ' child rows stay.
                oSQL = "DELETE tbl_IngOrigen FROM tbl_IngOrigen, " & _
                                    "tbl_IngresoVntDet WHERE " & _
                                    "tbl_IngresoVntDet.SucId = tbl_IngOrigen.sucid and " & _
                                    "tbl_IngresoVntDet.fecha = tbl_IngOrigen.fecha and " & _
                                    "tbl_IngresoVntDet.NODET = tbl_IngOrigen.NODET AND " & _
                                    _where
                cnn.Execute(oSQL, , ADODB.CommandTypeEnum.adCmdText)
                oSQL = "DELETE tbl_IngFormaPago FROM tbl_IngFormaPago, " & _
                                    "tbl_IngresoVntDet WHERE " & _
                                    "tbl_IngresoVntDet.SucId = tbl_IngFormaPago.sucid and " & _
                                    "tbl_IngresoVntDet.fecha = tbl_IngFormaPago.fecha and " & _
                                    "tbl_IngresoVntDet.NODET = tbl_IngFormaPago.NODET AND " & _
                                    _where
                cnn.Execute(oSQL, , ADODB.CommandTypeEnum.adCmdText)
                ' Headers go last, after both child tables have been cleared through them.
                oSQL = "DELETE FROM tbl_IngresoVntDet WHERE " & _
                                    _where
                cnn.Execute(oSQL, , ADODB.CommandTypeEnum.adCmdText)
            Next
            Dim rsEnc As ADODB.Recordset

            rsEnc = New ADODB.Recordset

            While Not rs.EOF
                Dim idDet As Long = CLng(rs.Fields("NoDet").Value)
                ' This key (branch, NoDet, day) identifies one document. It is reused for the
                ' header, origin and payment tables, which all carry these three columns.
                Dim sqlBase As String = "WHERE SucId = '" & sucId & "' and NoDet = " & idDet & " AND Fecha = CONVERT(datetime,'" & Format(New Date(rs.Fields("ANIO").Value, rs.Fields("MES").Value, rs.Fields("DIA").Value), "yyyy-MM-dd") & "',102) "
                ' Removes a header with the same key only while it is unapplied. An applied header
                ' survives and blocks the insert below.
                oSQL = "DELETE FROM tbl_IngresoVntDet " & sqlBase & " AND (DAplicContab is NULL or DAplicContab = 0)"
                cnn.Execute(oSQL, , ADODB.CommandTypeEnum.adCmdText)
                rsEnc.Open("SELECT * FROM tbl_IngresoVntDet " & sqlBase, cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                ' Rows are inserted only when no header is left with this key. When an applied
                ' header remains, this sent row, its origins, folios and payments are all skipped.
                If rsEnc.EOF Then
                    rsEnc.AddNew()
                    CopiarRecordset(rs, rsEnc)
                    rsEnc.Update()

                    ' Setting an ADO Filter moves to the first matching row, so the loop below
                    ' walks only this document's origin rows without a MoveFirst.
                    rsDetalle.Filter = String.Format("SucId = '{0}' and NoDet = {1} AND DIA = {2} AND MES = {3} AND ANIO = {4}", sucId, rs.Fields("NoDet").Value, rs.Fields("DIA").Value, rs.Fields("MES").Value, rs.Fields("ANIO").Value)
                    ' Clears any origin rows still stored under this key before the copies, so
                    ' sending the same document again does not duplicate them.
                    cnn.Execute("DELETE FROM tbl_IngOrigen " & sqlBase, , ADODB.CommandTypeEnum.adCmdText)
                    Dim rsD As New ADODB.Recordset
                    ' Opened on the key just emptied; the query only provides an updatable cursor
                    ' for AddNew.
                    rsD.Open("SELECT * FROM tbl_IngOrigen " & sqlBase, cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
                    While Not rsDetalle.EOF
                        rsD.AddNew()
                        CopiarRecordset(rsDetalle, rsD)
                        rsD.Update()
                        rsDetalle.MoveNext()
                    End While
                    rsD.Close()

                    Dim foliof As Integer
                    Dim foliod As Integer
                    ' A value that does not parse leaves the folio at 0, which the checks below
                    ' treat as absent.
                    Integer.TryParse(rs.Fields("FOLIOI").Value, foliod)
                    Integer.TryParse(rs.Fields("FOLIOF").Value, foliof)

                    ' Quotes are doubled because the series is put inside SQL string literals.
                    Dim serie As String = Replace(CStr(rs.Fields("SERIE").Value), "'", "''")
                    Dim fecha As String = Format(New Date(rs.Fields("ANIO").Value, rs.Fields("MES").Value, rs.Fields("DIA").Value), "yyyy-MM-dd")

                    ' With FOLIOI 10 and FOLIOF 12, folios 10, 11 and 12 are each registered. If
                    ' FOLIOF is below FOLIOI, the loop runs zero times. With only FOLIOI set, that
                    ' single folio is registered. With neither set, nothing is registered.
                    If foliof > 0 Then
                        For i_folio = foliod To foliof
                            ' Delete-then-insert keeps one row per series and folio, dated by the
                            ' latest send.
                            cnn.Execute("DELETE FROM TBL_INGRESOSERIE WHERE SERIE = '" & serie & "' AND FOLIO = " & i_folio, , ADODB.CommandTypeEnum.adCmdText)
                            cnn.Execute("INSERT INTO TBL_INGRESOSERIE (SERIE, FOLIO, FECHA) VALUES ('" & serie & "', " & i_folio & ",CONVERT(datetime,'" & fecha & "', 102))", , ADODB.CommandTypeEnum.adCmdText)
                        Next
                    ElseIf foliod > 0 Then
                        cnn.Execute("DELETE FROM TBL_INGRESOSERIE WHERE SERIE = '" & serie & "' AND FOLIO = " & foliod, , ADODB.CommandTypeEnum.adCmdText)
                        cnn.Execute("INSERT INTO TBL_INGRESOSERIE (SERIE, FOLIO, FECHA) VALUES ('" & serie & "', " & foliod & ",CONVERT(datetime,'" & fecha & "', 102))", , ADODB.CommandTypeEnum.adCmdText)
                    End If

                    ' Payment rows are filtered by the same key as the origin rows and replaced in
                    ' the same way.
                    rsDetalle2.Filter = String.Format("SucId = '{0}' and NoDet = {1} AND DIA = {2} AND MES = {3} AND ANIO = {4}", sucId, rs.Fields("NoDet").Value, rs.Fields("DIA").Value, rs.Fields("MES").Value, rs.Fields("ANIO").Value)
                    cnn.Execute("DELETE FROM tbl_IngFormaPago " & sqlBase, , ADODB.CommandTypeEnum.adCmdText)
                    Dim rsF As New ADODB.Recordset
                    rsF.Open("SELECT * FROM tbl_IngFormaPago " & sqlBase, cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
                    While Not rsDetalle2.EOF
                        rsF.AddNew()
                        CopiarRecordset(rsDetalle2, rsF)
                        rsF.Update()
                        rsDetalle2.MoveNext()
                    End While
                    rsF.Close()

                End If
                ' Closed on every pass, including skipped ones, because the same object is
                ' reopened for the next header.
                rsEnc.Close()
                rs.MoveNext()
            End While
            ' The commit is reached only after every day is purged and every header is processed,
            ' so the call saves all of it or none of it.
            cnn.CommitTrans()
            enTrans = False
        Catch ex As Exception
            ' Rolls back, closes the connection and rethrows, so the caller sees the original
            ' error.
            If (enTrans) Then
                cnn.RollbackTrans()
                enTrans = False
            End If
            cnn.Close()
            Throw ex
        End Try
        ' These closes run only on the success path; the Catch has already closed the connection
        ' on failure.
        rs.Close()
        cnn.Close()

    End Function

    ''' <summary>
    ''' Same flow as Enviar_Ingresos_Entradas, but for collection documents. The first detail
    ''' recordset goes into tbl_CobranzaDet, keyed by NoDoc instead of NoDet.
    ''' </summary>
    <WebMethod(), SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Cobranza(ByVal datos() As Byte, ByVal datosDetalle() As Byte, ByVal datosDetalle2() As Byte) As Long
        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        Dim rs As ADODB.Recordset = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then Exit Function

        Dim rsDetalle As ADODB.Recordset = RsSerializable.DeserializarRs(datosDetalle)
        Dim rsDetalle2 As ADODB.Recordset = RsSerializable.DeserializarRs(datosDetalle2)

        Dim cnn As ADODB.Connection = New ADODB.Connection

        cnn = Abrir_Conexion_Empresa()

        ' The deletes of the days sent and the rows that replace them are one transaction, so a
        ' failure anywhere leaves those days as they were.
        cnn.BeginTrans()
        Dim enTrans As Boolean = True
        Try
            Dim da As New System.Data.OleDb.OleDbDataAdapter
            Dim dt As New DataTable
            da.Fill(dt, rs.Clone(ADODB.LockTypeEnum.adLockUnspecified))

            Dim dias = From r In dt _
                       Group By Fecha = CType(r.Item("FECHA"), DateTime), Mes = CInt(r.Item("MES")), Dia = CInt(r.Item("DIA")), Anio = CInt(r.Item("ANIO")) _
                            Into Group _
                       Select (New With {Fecha, Mes, Dia, Anio})

            Dim oSQL As String = ""
            Dim _where As String = ""

            For Each i In dias
                ' Unlike the income method, this matches DOCCOBRANZA = 1. The two methods
                ' therefore purge separate sets of headers for the same day.
                _where = "tbl_IngresoVntDet.SucId = '" & sucId & "'" & _
                    " AND tbl_IngresoVntDet.Fecha = " & _
                    "CONVERT(datetime, '" & Format(New Date(i.Anio, i.Mes, i.Dia), "yyyy-MM-dd") & "',102)" & _
                    " AND (ISNULL(tbl_IngresoVntDet.DAplicContab,0) = 0)" & _
                    " AND (ISNULL(tbl_IngresoVntDet.DOCCOBRANZA,0) = 1)" & _
                    " AND tbl_IngresoVntDet.ACT = '1' "

                ' Collection detail rows link to their header by NoDoc = NODET rather than by a
                ' NODET column.
                oSQL = "DELETE tbl_CobranzaDet FROM tbl_CobranzaDet, " & _
                                    "tbl_IngresoVntDet WHERE " & _
                                    "tbl_IngresoVntDet.SucId = tbl_CobranzaDet.sucid and " & _
                                    "tbl_IngresoVntDet.fecha = tbl_CobranzaDet.fecha and " & _
                                    "tbl_IngresoVntDet.NODET = tbl_CobranzaDet.NoDoc AND " & _
                                    _where
                cnn.Execute(oSQL, , ADODB.CommandTypeEnum.adCmdText)
                oSQL = "DELETE tbl_IngFormaPago FROM tbl_IngFormaPago, " & _
                                    "tbl_IngresoVntDet WHERE " & _
                                    "tbl_IngresoVntDet.SucId = tbl_IngFormaPago.sucid and " & _
                                    "tbl_IngresoVntDet.fecha = tbl_IngFormaPago.fecha and " & _
                                    "tbl_IngresoVntDet.NODET = tbl_IngFormaPago.NODET AND " & _
                                    _where
                cnn.Execute(oSQL, , ADODB.CommandTypeEnum.adCmdText)
                oSQL = "DELETE FROM tbl_IngresoVntDet WHERE " & _
                                    _where
                cnn.Execute(oSQL, , ADODB.CommandTypeEnum.adCmdText)
            Next

            Dim rsEnc As ADODB.Recordset
            Dim rsCobDet As ADODB.Recordset

            rsEnc = New ADODB.Recordset
            While Not rs.EOF
                Dim idDet As Long = CLng(rs.Fields("NoDet").Value)
                Dim sqlBase As String = "WHERE SucId = '" & sucId & "' and NoDet = " & idDet & " AND Fecha = CONVERT(datetime,'" & Format(New Date(rs.Fields("ANIO").Value, rs.Fields("MES").Value, rs.Fields("DIA").Value), "yyyy-MM-dd") & "',102) "
                ' The same unapplied-only delete as in the income method. An applied header makes
                ' the EOF test below skip this document.
                oSQL = "DELETE FROM tbl_IngresoVntDet " & sqlBase & " AND (DAplicContab is NULL or DAplicContab = 0)"
                cnn.Execute(oSQL, , ADODB.CommandTypeEnum.adCmdText)
                rsEnc.Open("SELECT * FROM tbl_IngresoVntDet " & sqlBase, cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                If rsEnc.EOF Then
                    rsEnc.AddNew()
                    CopiarRecordset(rs, rsEnc)
                    rsEnc.Update()

                    ' The filter uses the NoDoc column of the detail payload, matched to the
                    ' header's NoDet.
                    rsDetalle.Filter = String.Format("SucId = '{0}' and NoDoc = {1} and DIA = {2} AND MES = {3} AND ANIO = {4}", sucId, rs.Fields("NoDet").Value, rs.Fields("DIA").Value, rs.Fields("MES").Value, rs.Fields("ANIO").Value)
                    ' sqlBase cannot be reused here because this table names the document column
                    ' NoDoc, so the key is spelled out again.
                    cnn.Execute("DELETE FROM tbl_CobranzaDet WHERE SucId = '" & sucId & "' and NoDoc = " & idDet & " AND Fecha = CONVERT(datetime,'" & Format(New Date(rs.Fields("ANIO").Value, rs.Fields("MES").Value, rs.Fields("DIA").Value), "yyyy-MM-dd") & "',102) ", , ADODB.CommandTypeEnum.adCmdText)
                    rsCobDet = New ADODB.Recordset
                    rsCobDet.Open("SELECT * FROM tbl_CobranzaDet WHERE SucId = '" & sucId & "' and NoDoc = " & idDet & " AND Fecha = CONVERT(datetime,'" & Format(New Date(rs.Fields("ANIO").Value, rs.Fields("MES").Value, rs.Fields("DIA").Value), "yyyy-MM-dd") & "',102) ", cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
                    While Not rsDetalle.EOF
                        rsCobDet.AddNew()
                        CopiarRecordset(rsDetalle, rsCobDet)
                        rsCobDet.Update()
                        rsDetalle.MoveNext()
                    End While
                    rsCobDet.Close()

                    ' Payment rows are handled exactly as in the income method, keyed by NoDet
                    ' through sqlBase.
                    rsDetalle2.Filter = String.Format("SucId = '{0}' and NoDet = {1} and DIA = {2} AND MES = {3} AND ANIO = {4}", sucId, rs.Fields("NoDet").Value, rs.Fields("DIA").Value, rs.Fields("MES").Value, rs.Fields("ANIO").Value)
                    cnn.Execute("DELETE FROM tbl_IngFormaPago " & sqlBase, , ADODB.CommandTypeEnum.adCmdText)
                    Dim rsF As New ADODB.Recordset
                    rsF.Open("SELECT * FROM tbl_IngFormaPago " & sqlBase, cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
                    While Not rsDetalle2.EOF
                        rsF.AddNew()
                        CopiarRecordset(rsDetalle2, rsF)
                        rsF.Update()
                        rsDetalle2.MoveNext()
                    End While
                    rsF.Close()

                End If
                rsEnc.Close()
                rs.MoveNext()
            End While
            ' One commit covers the purge and all inserted rows, as in the income method.
            cnn.CommitTrans()
            enTrans = False
        Catch ex As Exception
            If (enTrans) Then
                cnn.RollbackTrans()
                enTrans = False
            End If
            cnn.Close()
            Throw ex
        End Try
        rs.Close()
        cnn.Close()

    End Function

End Class
