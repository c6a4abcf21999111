' Exposes SOAP web methods that move data between a branch client and the company database as ADO
' recordsets, which RsSerializable turns into byte arrays and back. Every web method first calls
' Validar_Entrada_Sucursal and then opens a connection from Abrir_Conexion_Empresa. Most methods
' build parameterized commands through Crear_Comando and scope them to the shared sucId value. The
' Recibir methods return matching rows serialized, or Nothing when there are none. The Enviar
' methods deserialize incoming rows and upsert or replace stored ones, and the Eliminar methods
' delete a record and its dependent rows in one transaction unless it carries the DAplicContab
' flag.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

<System.Web.Services.WebService(Namespace:="http://servicios.example/FenleNia/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Partial Public Class ServicioWebEllevex
    Inherits System.Web.Services.WebService
#Region "FenleNia - Enviar Terceros"
    ''' <summary>
    ''' Upserts incoming rows into tbl_CatAcreDeu, keyed by sucId and Ad_Id. Rows are saved one at a
    ''' time with no transaction, so rows written before a failing row stay stored when the
    ''' exception is rethrown.
    ''' </summary>
    <WebMethod()> _
<SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Terceros(ByVal datos() As Byte) As Long
        Validar_Entrada_Sucursal()
        Dim cn As ADODB.Connection
        ' A null payload, or one that does not deserialize, ends the method before any connection
        ' is opened.
        If datos Is Nothing Then Exit Function
        Dim rs As ADODB.Recordset
        Dim updRs As ADODB.Recordset
        rs = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then Exit Function
        cn = Abrir_Conexion_Empresa()
        Try
            updRs = New ADODB.Recordset
            While Not rs.EOF
                ' A static optimistic cursor allows the fetched row to be edited in place. EOF
                ' means no row exists yet for this branch and Ad_Id, so a new row is added
                ' instead.
                updRs.Open(Crear_Comando(cn, "SELECT * FROM tbl_CatAcreDeu WHERE SucId = ? and Ad_Id = ?", sucId, rs.Fields("Ad_Id").Value), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                If updRs.EOF Then
                    updRs.AddNew()
                End If
                CopiarRecordset(rs, updRs)
                ' SucId is set after the copy, so the stored row carries the caller's branch
                ' whatever SucId the incoming row held.
                updRs.Fields("SucId").Value = sucId
                updRs.Update()
                ' Closing the recordset here lets the same object be reopened for the next
                ' incoming row.
                updRs.Close()
                rs.MoveNext()
            End While
            rs.Close()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
    End Function
#End Region

#Region "FenleNia - Recibir Documentos Cedulas para CFDI"
    ''' <summary>
    ''' Returns the caller branch's TBL_ARCHING rows serialized, or Nothing when the branch has
    ''' none.
    ''' </summary>
    <WebMethod()> _
<SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_DocumentosXMLCFDI() As Byte()
        Validar_Entrada_Sucursal()
        Dim cn As New ADODB.Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New ADODB.Recordset
            Dim sql As String
            sql = "SELECT IDARCHING ,FECHA, SUCID, NODET , REFERENCIA, NOMBRE,DESCRIPCION, ENVIADOWEB FROM TBL_ARCHING WHERE SUCID = ? "
            ' A static cursor is used so that RecordCount holds the real row count, which the
            ' empty check below relies on.
            rs.Open(Crear_Comando(cn, sql, sucId), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            ' Callers get Nothing rather than an empty serialized set and must test for it. The
            ' Finally block still closes the connection on this early return.
            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If
            Dim datos() As Byte
            datos = RsSerializable.SerializarRs(rs)
            rs.Close()
            Return datos
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
    End Function

#End Region


#Region "FenleNia - Recibir Terceros"
    ''' <summary>
    ''' Returns only the key and account-number columns of the branch's tbl_CatAcreDeu rows,
    ''' serialized, or Nothing if there are none.
    ''' </summary>
    <WebMethod()> _
<SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Terceros() As Byte()
        Validar_Entrada_Sucursal()
        Dim cn As ADODB.Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As New ADODB.Recordset
            rs.Open(Crear_Comando(cn, "SELECT SucId, Ad_Id, CueNumero, CueNumeroAnticipo FROM tbl_CatAcreDeu WHERE SucId = ? ", sucId), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If
            Dim datos() As Byte
            datos = RsSerializable.SerializarRs(rs)
            rs.Close()
            Return datos
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
    End Function
#End Region


#Region "FenleNia - Enviar Nomina"
    ''' <summary>
    ''' Replaces payroll headers and their details for the caller's branch, using one transaction
    ''' per incoming NoNomina. First the stored header is deleted if it is unposted. If a row still
    ''' remains, it has DAplicContab set, and that payroll is left untouched, details included.
    ''' Otherwise the header is inserted and its details are rewritten from the datosDetalle rows
    ''' that match it.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    <WebMethod()> _
    Public Function Enviar_Nomina(ByVal datos() As Byte, ByVal datosDetalle() As Byte) As Long
        Validar_Entrada_Sucursal()
        Dim cn As ADODB.Connection
        If datos Is Nothing Then Exit Function
        Dim rs As ADODB.Recordset
        Dim updRs As ADODB.Recordset
        Dim rsDet As ADODB.Recordset
        Dim rsdDet As ADODB.Recordset
        rs = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then Exit Function
        ' The detail set is deserialized once and narrowed for each header with Filter below.
        rsDet = RsSerializable.DeserializarRs(datosDetalle)
        cn = Abrir_Conexion_Empresa()
        updRs = New ADODB.Recordset
        While Not rs.EOF
            ' Each header gets its own transaction, so payrolls committed earlier stay saved if a
            ' later one fails.
            cn.BeginTrans()
            Dim enTran As Boolean = True
            Try
                ' Only rows with DAplicContab null or 0 are removed. A posted payroll survives
                ' this delete, which makes the SELECT below return a row.
                Crear_Comando(cn, "DELETE FROM tbl_Nomina WHERE (DAplicContab is NULL or DAplicContab = 0) and SucId = ? and NoNomina = ?", sucId, rs.Fields("NoNomina").Value).Execute(, , ADODB.CommandTypeEnum.adCmdText)
                updRs.Open(Crear_Comando(cn, "SELECT * FROM tbl_Nomina WHERE SucId = ? and NoNomina = ?", sucId, rs.Fields("NoNomina").Value), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                ' EOF here means nothing posted exists for this NoNomina, so the incoming header
                ' may be written.
                If updRs.EOF Then
                    updRs.AddNew()
                    CopiarRecordset(rs, updRs)
                    updRs.Fields("SucId").Value = sucId
                    updRs.Update()
                    ' Example: with sucId S01 and NoNomina 7, the filter is SucId = 'S01' and
                    ' NoNomina = 7. Only detail rows sent for that payroll and branch are copied,
                    ' and detail rows carrying another SucId are skipped.
                    rsDet.Filter = "SucId = '" & sucId & "' and NoNomina = " & rs.Fields("NoNomina").Value
                    ' Stored details are deleted before inserting, so the detail rows end up
                    ' exactly as sent rather than merged with old ones.
                    Crear_Comando(cn, "DELETE FROM tbl_Nomina_Det WHERE SucId = ? and NoNomina = ?", sucId, rs.Fields("NoNomina").Value).Execute(, , ADODB.CommandTypeEnum.adCmdText)
                    rsdDet = New ADODB.Recordset
                    rsdDet.Open(Crear_Comando(cn, "SELECT * FROM tbl_Nomina_Det WHERE SucId = ? and NoNomina = ?", sucId, rs.Fields("NoNomina").Value), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    ' Setting Filter moves the recordset to the first matching record, so this
                    ' loop walks only that payroll's details.
                    While Not rsDet.EOF
                        rsdDet.AddNew()
                        CopiarRecordset(rsDet, rsdDet)
                        rsdDet.Fields("SucId").Value = sucId
                        rsdDet.Update()
                        rsDet.MoveNext()
                    End While
                    rsdDet.Close()
                End If
                ' updRs is closed on both paths so it can be reopened for the next NoNomina.
                updRs.Close()
                cn.CommitTrans()
                enTran = False
            Catch ex As Exception
                ' enTran keeps a rollback from running after a commit. The connection is closed
                ' here because the closing calls after the loop are skipped once the exception
                ' propagates.
                If enTran Then
                    cn.RollbackTrans()
                    enTran = False
                End If
                cn.Close()
                Throw ex
            End Try
            rs.MoveNext()
        End While
        rs.Close()
        cn.Close()
    End Function
#End Region

#Region "FenleNia - recibir nomina"
    ''' <summary>
    ''' Returns the branch's payroll headers that have DAplicContab = 1, with PolFecha also split
    ''' into separate day, month and year columns, or Nothing when none match.
    ''' </summary>
    <WebMethod()> _
<SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Nomina() As Byte()
        Validar_Entrada_Sucursal()
        Dim cn As ADODB.Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            rs.Open(Crear_Comando(cn, "SELECT DAY(PolFecha) AS DIAPOL, MONTH(PolFecha) AS MESPOL, YEAR(PolFecha) AS ANIOPOL, SucId, NoNomina, PolFecha, PolTipo, PolNum, DAplicContab FROM tbl_Nomina WHERE DAplicContab = 1 and  SucId = ? ", sucId), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If
            Dim datos() As Byte
            datos = RsSerializable.SerializarRs(rs)
            rs.Close()
            Return datos
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
    End Function
#End Region


#Region "FenleNia - recibir estado de cuenta Bancario"
    ''' <summary>
    ''' Returns reconciled bank-statement detail rows with no branch filter. The query takes no
    ''' parameters, so it is opened as plain SQL on the connection instead of through Crear_Comando.
    ''' </summary>
    <WebMethod()> _
<SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_EdoCuenta_Bancarios() As Byte()
        Validar_Entrada_Sucursal()
        Dim cn As ADODB.Connection
        cn = Abrir_Conexion_Empresa()
        Try
            Dim rs As ADODB.Recordset
            rs = New ADODB.Recordset
            ' A detail row joins its header by bank, account number, and the month and year of
            ' FECHA matched against FECHAMOV, so one header covers one calendar month. Only
            ' headers with Completo = 1 qualify. ISNULL maps a null CONCILIA to an empty string,
            ' so both null and empty values are excluded.
            rs.Open("SELECT DAY(TblCuentaBanD.FECHA) AS DIAPOL, MONTH(TblCuentaBanD.FECHA) AS MESPOL, YEAR(TblCuentaBanD.FECHA) AS ANIOPOL, TblCuentaBanD.IdBanco, TblCuentaBanD.CHQBANNOCUE, TblCuentaBanD.ID, TblCuentaBanD.Consecutivo, TblCuentaBanD.CONCILIA, TblCuentaBanD.PROPUESTA FROM TblCuentaBanD INNER JOIN TblCuentaBanG ON TblCuentaBanD.IdBanco = TblCuentaBanG.IdBanco AND TblCuentaBanD.CHQBANNOCUE = TblCuentaBanG.CHQBANNOCUE AND MONTH(TblCuentaBanD.FECHA) = MONTH(TblCuentaBanG.FECHAMOV) AND YEAR(TblCuentaBanD.FECHA) = YEAR(TblCuentaBanG.FECHAMOV) WHERE TblCuentaBanG.Completo = 1 AND ISNULL(TblCuentaBanD.CONCILIA,'') <> ''", _
                     cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            If rs.RecordCount = 0 Then
                rs.Close()
                Return Nothing
            End If
            Dim datos() As Byte
            datos = RsSerializable.SerializarRs(rs)
            rs.Close()
            Return datos
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try
    End Function
#End Region


#Region "FenleNia - Eliminar Documento de Terceros"
    ''' <summary>
    ''' Deletes a third-party document and its dependent rows in one transaction and returns True.
    ''' It returns False without deleting when NumDoc is not positive or the document is flagged
    ''' DAplicContab. A NumDoc with no stored document still runs the statements, which match
    ''' nothing, and returns True.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    <WebMethod()> _
    Public Function Eliminar_Documento_Tercero(ByVal NumDoc As Long) As Boolean
        Validar_Entrada_Sucursal()
        If NumDoc <= 0 Then Return False

        Dim cn As New ADODB.Connection
        Dim enTran As Boolean

        Try
            cn = Abrir_Conexion_Empresa()

            ' The transaction is opened before the flag is read, so the check and the deletes
            ' share one transaction.
            cn.BeginTrans()
            enTran = True

            Dim rs As New ADODB.Recordset
            rs.Open(Crear_Comando(cn, "SELECT TOP 1 DAplicContab FROM tbl_DocTerc WHERE SucId = ? AND NumDoc = ?", sucId, NumDoc), , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
            Dim DAplicContab As Boolean
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields("DAplicContab").Value) Then
                    ' The field value is converted to Boolean, so any nonzero value counts as
                    ' posted. A missing row or a null value leaves the flag False.
                    DAplicContab = rs.Fields("DAplicContab").Value
                End If
            End If
            rs.Close()

            ' Returning here leaves enTran True, so the Finally block rolls back the still-open
            ' transaction before closing the connection.
            If DAplicContab Then
                Return False
            End If

            Dim sql As String

            ' TBL_PASIVPERDET rows that point to this document through SUCDOC and NUMDOC are kept.
            ' They are unlinked by blanking SUCDOC and REFDOC and setting NUMDOC to 0.
            sql = "UPDATE TBL_PASIVPERDET SET SUCDOC = '' , NUMDOC = 0, REFDOC = '' WHERE  SUCDOC = ? AND NUMDOC = ?"
            Crear_Comando(cn, sql, sucId, NumDoc).Execute(, , ADODB.CommandTypeEnum.adCmdText)

            ' Archive and detail rows are removed before the TBL_DOCTERC header, which is deleted
            ' last.
            sql = "DELETE FROM TBL_DOCTERDETARCH WHERE SUCID = ? AND NUMDOC = ?"
            Crear_Comando(cn, sql, sucId, NumDoc).Execute(, , ADODB.CommandTypeEnum.adCmdText)

            sql = "DELETE FROM TBL_DOCTERCDET WHERE SUCID = ? AND NUMDOC = ?"
            Crear_Comando(cn, sql, sucId, NumDoc).Execute(, , ADODB.CommandTypeEnum.adCmdText)

            sql = "DELETE FROM TBL_DOCTERC WHERE SUCID = ? AND NUMDOC = ?"
            Crear_Comando(cn, sql, sucId, NumDoc).Execute(, , ADODB.CommandTypeEnum.adCmdText)

            cn.CommitTrans()
            enTran = False

            Return True
        Catch ex As Exception
            ' The catch rolls back and clears enTran, so the Finally block does not roll back a
            ' second time.
            If enTran Then
                cn.RollbackTrans()
                enTran = False
            End If
            Throw ex
        Finally
            If enTran Then
                cn.RollbackTrans()
                enTran = False
            End If
            cn.Close()
        End Try
    End Function
#End Region

#Region "FenleNia - Eliminar Cheque"
    ''' <summary>
    ''' Deletes a cheque or transfer and its detail rows, keyed by bank id, account number, cheque
    ''' number, egress type and the caller's sucId. It follows the same rules as the document
    ''' delete: any empty key string or a set DAplicContab flag returns False, and nothing is
    ''' deleted.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    <WebMethod()> _
    Public Function Eliminar_Cheque_Transferencia(ByVal CHQBANID As String, ByVal CHQBANNOCUE As String, ByVal NOCHEQUE As String, ByVal TIPOEGRESO As String) As Boolean
        Validar_Entrada_Sucursal()
        If CHQBANID.Length = 0 OrElse CHQBANNOCUE.Length = 0 OrElse NOCHEQUE.Length = 0 OrElse TIPOEGRESO.Length = 0 Then Return False

        Dim cn As New ADODB.Connection
        Dim enTran As Boolean

        Try
            cn = Abrir_Conexion_Empresa()

            cn.BeginTrans()
            enTran = True

            Dim rs As New ADODB.Recordset
            ' SELECT TOP 1 * fetches the whole row only to read DAplicContab. The five values are
            ' passed in the same order as the placeholders.
            rs.Open(Crear_Comando(cn, "SELECT TOP 1 * FROM TBL_CHEQUE WHERE CHQBANID = ? AND CHQBANNOCUE = ? AND NOCHEQUE = ?  AND TIPOEGRESO = ? AND SUCID = ?", CHQBANID, CHQBANNOCUE, NOCHEQUE, TIPOEGRESO, sucId), , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)

            Dim DAplicContab As Boolean
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields("DAplicContab").Value) Then
                    DAplicContab = rs.Fields("DAplicContab").Value
                End If
            End If
            rs.Close()

            If DAplicContab Then
                Return False
            End If

            Dim sql As String

            ' TBL_CHEQUEDET rows are removed first, then the TBL_CHEQUE header, both matched on
            ' the same five-column key.
            sql = "DELETE FROM TBL_CHEQUEDET WHERE CHQBANID = ? AND CHQBANNOCUE = ? AND NOCHEQUE = ?  AND TIPOEGRESO = ? AND SUCID = ?"
            Crear_Comando(cn, sql, CHQBANID, CHQBANNOCUE, NOCHEQUE, TIPOEGRESO, sucId).Execute(, , ADODB.CommandTypeEnum.adCmdText)

            sql = "DELETE FROM TBL_CHEQUE WHERE CHQBANID = ? AND CHQBANNOCUE = ? AND NOCHEQUE = ?  AND TIPOEGRESO = ? AND SUCID = ?"
            Crear_Comando(cn, sql, CHQBANID, CHQBANNOCUE, NOCHEQUE, TIPOEGRESO, sucId).Execute(, , ADODB.CommandTypeEnum.adCmdText)

            cn.CommitTrans()
            enTran = False

            Return True
        Catch ex As Exception
            If enTran Then
                cn.RollbackTrans()
                enTran = False
            End If
            Throw ex
        Finally
            If enTran Then
                cn.RollbackTrans()
                enTran = False
            End If
            cn.Close()
        End Try
    End Function
#End Region


#Region "FenleNia - Eliminar Comprobaciones de Gastos"
    ''' <summary>
    ''' Deletes an expense voucher and its detail rows for the caller's branch. NumDoc is a string
    ''' here, so an empty value returns False, and Crear_Comando binds it as varchar rather than
    ''' bigint.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    <WebMethod()> _
    Public Function Eliminar_Comprobacion_Gastos(ByVal NumDoc As String) As Boolean
        Validar_Entrada_Sucursal()
        If NumDoc.Length = 0 Then Return False

        Dim cn As New ADODB.Connection
        Dim enTran As Boolean

        Try
            cn = Abrir_Conexion_Empresa()

            cn.BeginTrans()
            enTran = True

            Dim rs As New ADODB.Recordset
            ' The flag check mirrors the other deletes: a missing row or a null DAplicContab lets
            ' the delete proceed.
            rs.Open(Crear_Comando(cn, "SELECT TOP 1 DAplicContab FROM TBL_COMPGASTOS WHERE SucId = ? AND NumDoc = ?", sucId, NumDoc), , ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
            Dim DAplicContab As Boolean
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields("DAplicContab").Value) Then
                    DAplicContab = rs.Fields("DAplicContab").Value
                End If
            End If
            rs.Close()

            If DAplicContab Then
                Return False
            End If

            Dim sql As String

            ' Detail rows are deleted before the TBL_COMPGASTOS header.
            sql = "DELETE FROM TBL_COMPGASTOSDET WHERE SUCID = ? AND NUMDOC = ?"
            Crear_Comando(cn, sql, sucId, NumDoc).Execute(, , ADODB.CommandTypeEnum.adCmdText)

            sql = "DELETE FROM TBL_COMPGASTOS WHERE SUCID = ? AND NUMDOC = ?"
            Crear_Comando(cn, sql, sucId, NumDoc).Execute(, , ADODB.CommandTypeEnum.adCmdText)

            cn.CommitTrans()
            enTran = False

            Return True
        Catch ex As Exception
            If enTran Then
                cn.RollbackTrans()
                enTran = False
            End If
            Throw ex
        Finally
            If enTran Then
                cn.RollbackTrans()
                enTran = False
            End If
            cn.Close()
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Follows the same per-document flow as Enviar_Nomina on tbl_DocTerc and tbl_DocTercDet, keyed
    ''' by NumDoc. An unposted stored document is replaced together with its details. A document
    ''' with DAplicContab set is kept as it is, and its incoming rows are ignored.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
        Public Function Enviar_Documentos_Terceros(ByVal datos() As Byte, ByVal datosDetalle() As Byte) As Long
        Validar_Entrada_Sucursal()

        Dim cn As ADODB.Connection

        If datos Is Nothing Then Exit Function
        Dim rs As ADODB.Recordset
        Dim updRs As ADODB.Recordset
        Dim rsDet As ADODB.Recordset
        Dim rsdDet As ADODB.Recordset
        rs = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then Exit Function

        rsDet = RsSerializable.DeserializarRs(datosDetalle)

        cn = Abrir_Conexion_Empresa()

        updRs = New ADODB.Recordset

        While Not rs.EOF
            cn.BeginTrans()
            Dim enTran As Boolean = True
            Try
                ' Deleting the unposted stored row first means the SELECT below finds a row only
                ' when a posted document with this NumDoc exists.
                Crear_Comando(cn, "DELETE FROM tbl_DocTerc WHERE (DAplicContab is NULL or DAplicContab = 0) and SucId = ? and NumDoc = ?", sucId, rs.Fields("NumDoc").Value).Execute(, , ADODB.CommandTypeEnum.adCmdText)
                updRs.Open(Crear_Comando(cn, "SELECT * FROM tbl_DocTerc WHERE SucId = ? and NumDoc = ?", sucId, rs.Fields("NumDoc").Value), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                If updRs.EOF Then
                    updRs.AddNew()
                    CopiarRecordset(rs, updRs)
                    updRs.Fields("SucId").Value = sucId
                    updRs.Update()
                    ' Example: for sucId S01 and NumDoc 42, the filter reads SucId = 'S01' and
                    ' NumDoc = 42.
                    rsDet.Filter = "SucId = '" & sucId & "' and NumDoc = " & rs.Fields("NumDoc").Value
                    Crear_Comando(cn, "DELETE FROM tbl_DocTercDet WHERE SucId = ? and NumDoc = ?", sucId, rs.Fields("NumDoc").Value).Execute(, , ADODB.CommandTypeEnum.adCmdText)
                    rsdDet = New ADODB.Recordset
                    rsdDet.Open(Crear_Comando(cn, "SELECT * FROM tbl_DocTercDet WHERE SucId = ? and NumDoc = ?", sucId, rs.Fields("NumDoc").Value), , ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    While Not rsDet.EOF
                        rsdDet.AddNew()
                        CopiarRecordset(rsDet, rsdDet)
                        rsdDet.Fields("SucId").Value = sucId
                        rsdDet.Update()
                        rsDet.MoveNext()
                    End While
                    rsdDet.Close()
                End If
                updRs.Close()
                cn.CommitTrans()
                enTran = False
            Catch ex As Exception
                If enTran Then
                    cn.RollbackTrans()
                    enTran = False
                End If
                ' The rs.Close and cn.Close after the loop do not run once the exception is
                ' rethrown, so the connection is closed here.
                cn.Close()
                Throw ex
            End Try
            rs.MoveNext()
        End While
        rs.Close()
        cn.Close()
    End Function

    ''' <summary>
    ''' Builds a text command whose unnamed ? placeholders bind by position, so values must be
    ''' passed in the order the placeholders appear in sql. The runtime type of each value selects
    ''' the ADO type: Integer, Short and Byte become adInteger, Long becomes adBigInt, Double,
    ''' Single and Decimal become adDouble, and anything else is bound as text.
    ''' </summary>
    Private Function Crear_Comando(ByVal cn As ADODB.Connection, ByVal sql As String, ByVal ParamArray valores() As Object) As ADODB.Command
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        For Each valor As Object In valores
            If TypeOf valor Is Integer OrElse TypeOf valor Is Short OrElse TypeOf valor Is Byte Then
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, CInt(valor)))
            ElseIf TypeOf valor Is Long Then
                ' NumDoc in Eliminar_Documento_Tercero is a Long, so it binds as adBigInt.
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adBigInt, ADODB.ParameterDirectionEnum.adParamInput, 0, CLng(valor)))
            ElseIf TypeOf valor Is Double OrElse TypeOf valor Is Single OrElse TypeOf valor Is Decimal Then
                ' Decimal values go through CDbl, so they are bound as Double rather than as exact
                ' decimals.
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, CDbl(valor)))
            Else
                Dim texto As String = CStr(valor)
                ' The size is the text length with a floor of 1: a 3-character value gets size 3,
                ' and an empty string still gets size 1. Field values such as NoNomina are typed
                ' by whatever their Value holds at run time.
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(texto)), texto))
            End If
        Next
        Return cmd
    End Function

End Class
