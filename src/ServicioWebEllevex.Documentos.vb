' These web methods move branch documents between callers and the company database as ADO
' recordsets serialized to byte arrays by RsSerializable. Every public method first calls
' Validar_Entrada_Sucursal for the incoming "sucursal" SOAP header, then scopes each query with
' sucId. The Recibir methods read the branch's rows and return them serialized, or Nothing when
' there are none. The Enviar methods deserialize a header and a detail recordset and write them
' through CopiarRecordset inside ADO transactions. Every SQL statement is built as a string, with
' values passed through Texto_Sql or Numero_Sql.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports ADODB
Imports Ellevex.Mensajes

Imports System.Web.HttpServerUtility


Partial Public Class ServicioWebEllevex

    Inherits System.Web.Services.WebService

#Region "Propiedades"

#End Region

#Region "Utilerias SQL"

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. Concatenating
    ''' with "" turns Nothing into an empty string, so the caller never gets Nothing back.
    ''' </summary>
    Private Function Texto_Sql(ByVal valor As Object) As String

        ' Example: O'Neil becomes O''Neil, and the caller wraps it as 'O''Neil'.
        Return Replace(valor & "", "'", "''")

    End Function

    ''' <summary>
    ''' Formats a value for a comparison whose column may hold numbers or text. Numeric values go
    ''' unquoted; anything else becomes a quoted, escaped literal.
    ''' </summary>
    Private Function Numero_Sql(ByVal valor As Object) As String

        If IsNumeric(valor) Then Return CStr(valor)

        ' Example: 42 or the string "42" gives 42, while A-7 gives 'A-7'.
        Return "'" & Texto_Sql(valor) & "'"

    End Function

#End Region

#Region "Recibir documentos de terceros"

    ''' <summary>
    ''' Returns every tbl_DocTerc row of the caller's branch, with the policy date also split into
    ''' day, month and year columns.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Documentos_Terceros() As Byte()

        ' Runs before anything reads sucId, so an invalid header stops the call before the
        ' database is touched.
        Validar_Entrada_Sucursal()

        Dim conEmpresa As New Connection

        conEmpresa = Abrir_Conexion_Empresa()

        Try

            Dim rsDT As New Recordset

            ' A static cursor is what makes RecordCount return the real row count. A
            ' forward-only cursor would report -1.
            rsDT.Open("SELECT DAY(PolFecha) AS DIAPOL, MONTH(PolFecha) AS MESPOL, YEAR(PolFecha) AS ANIOPOL, SucId, NumDoc, PolFecha, PolTipo, PolNum, CueNumProv, DAplicContab, DCancel " & _
                      "FROM tbl_DocTerc " & _
                      "WHERE SucId = '" & Texto_Sql(sucId) & "' ", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

            ' An empty result returns Nothing instead of an empty serialized recordset, so callers
            ' must test for Nothing.
            If rsDT.RecordCount = 0 Then

                rsDT.Close()

                Return Nothing

            Else

                Dim rsDTSerializado As Byte()

                ' Serialization must happen before Close, because a closed recordset can no longer
                ' be read.
                rsDTSerializado = RsSerializable.SerializarRs(rsDT)

                rsDT.Close()

                Return rsDTSerializado

            End If

        Catch ex As Exception

            Throw ex

        Finally

            ' Runs on success, on the early Nothing return and on error.
            conEmpresa.Close()

        End Try

    End Function

#End Region

#Region "Enviar comprobacion de gastos"

    ''' <summary>
    ''' Stores expense-check documents: datos holds the headers and datosDetalle holds the detail
    ''' rows of all of them. The Long result is never assigned, so it is always 0.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
       <WebMethod()> _
    Public Function Enviar_Comprobacion_Gastos(ByVal datos As Byte(), ByVal datosDetalle As Byte()) As Long

        Validar_Entrada_Sucursal()

        ' Exit Function here returns the default 0 without opening a connection.
        If datos Is Nothing Then Exit Function

        Dim rsCGG As Recordset = RsSerializable.DeserializarRs(datos)

        If rsCGG Is Nothing Then Exit Function

        ' Detail rows for every header arrive together and are split per header by Filter inside
        ' the loop.
        Dim rsCGD As Recordset = RsSerializable.DeserializarRs(datosDetalle)

        Dim conEmpresa As New Connection

        conEmpresa = Abrir_Conexion_Empresa()

        Dim rs As New Recordset
        Dim rsDet As Recordset

        While Not rsCGG.EOF

            ' Each header gets its own transaction, so a failure undoes only the current document
            ' and leaves earlier ones committed.
            conEmpresa.BeginTrans()

            ' Stays True until CommitTrans succeeds, so the catch rolls back only a transaction
            ' that is still open.
            Dim errorTran As Boolean = True

            Try

                ' Only documents not yet applied to accounting (DAplicContab NULL or 0) are
                ' removed. An applied document keeps its stored row.
                conEmpresa.Execute("DELETE FROM tbl_CompGastos " & _
                                    "WHERE (DAplicContab is NULL or DAplicContab = 0) and SucId = '" & Texto_Sql(sucId) & "' and NumDoc = '" & Texto_Sql(rsCGG.Fields("NumDoc").Value) & "'", , CommandTypeEnum.adCmdText)

                rs.Open("SELECT * FROM tbl_CompGastos " & _
                         "WHERE SucId = '" & Texto_Sql(sucId) & "' and NumDoc = '" & Texto_Sql(rsCGG.Fields("NumDoc").Value) & "'", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                ' A row that survived the delete is an applied document, so it is not overwritten,
                ' and its details are not touched either.
                If rs.EOF Then

                    rs.AddNew()

                    CopiarRecordset(rsCGG, rs)

                    rs.Update()

                    ' Example: for branch S1 and document D1 the filter is SucId = 'S1' and NumDoc
                    ' = 'D1'. The incoming detail rows must carry the caller's SucId, not just the
                    ' header's NumDoc. Setting a new filter also moves the cursor to the first
                    ' matching row, so the loop below starts fresh for each header.
                    rsCGD.Filter = "SucId = '" & Texto_Sql(sucId) & "' and NumDoc = '" & Texto_Sql(rsCGG.Fields("NumDoc").Value) & "'"

                    ' Old detail rows of the document are removed without the DAplicContab
                    ' condition, because this branch only runs when the header was missing or just
                    ' deleted.
                    conEmpresa.Execute("DELETE FROM tbl_CompGastosDet " &
                                       "WHERE SucId = '" & Texto_Sql(sucId) & "' and NumDoc = '" & Texto_Sql(rsCGG.Fields("NumDoc").Value) & "'", , CommandTypeEnum.adCmdText)

                    rsDet = New Recordset

                    ' An optimistic lock allows AddNew/Update.
                    rsDet.Open("SELECT * FROM tbl_CompGastosDet " &
                              "WHERE SucId = '" & Texto_Sql(sucId) & "' and NumDoc = '" & Texto_Sql(rsCGG.Fields("NumDoc").Value) & "'", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

                    While Not rsCGD.EOF

                        rsDet.AddNew()

                        CopiarRecordset(rsCGD, rsDet)

                        rsDet.Update()

                        rsCGD.MoveNext()

                    End While

                    rsDet.Close()
                    rsDet = Nothing

                End If

                rs.Close()

                ' The header and its details are committed together.
                conEmpresa.CommitTrans()

                errorTran = False

            Catch ex As Exception

                If errorTran Then

                    conEmpresa.RollbackTrans()

                    errorTran = False

                End If

                ' The connection is closed before rethrowing, so documents after the failing one
                ' are never processed.
                conEmpresa.Close()

                Throw ex

            End Try

            ' Advances outside the Try, so the next header starts with a new transaction.
            rsCGG.MoveNext()

        End While

        rsCGG.Close()

        conEmpresa.Close()

    End Function

#End Region

#Region "Recibir comprobacion de gastos"

    ''' <summary>
    ''' Returns the branch's expense-check headers with the policy date split into day, month and
    ''' year, or Nothing when there are none.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Comprobacion_Gastos() As Byte()

        Validar_Entrada_Sucursal()

        Dim conEmpresa As New Connection

        conEmpresa = Abrir_Conexion_Empresa()

        Try

            Dim rs As New Recordset
            rs.Open("SELECT DAY(PolFecha) AS DIAPOL, MONTH(PolFecha) AS MESPOL, YEAR(PolFecha) AS ANIOPOL, SucId, NumDoc, PolFecha, PolTipo, PolNum, DAplicContab, DCancel FROM tbl_CompGastos WHERE SucId = '" & Texto_Sql(sucId) & "'", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

            ' With a static cursor RecordCount is exact, so zero rows returns Nothing rather than
            ' an empty payload.
            If rs.RecordCount = 0 Then

                rs.Close()
                Return Nothing

            Else

                Dim rsGOS As Byte()
                rsGOS = RsSerializable.SerializarRs(rs)

                rs.Close()

                Return rsGOS
            End If

        Catch ex As Exception
            Throw ex

        Finally
            conEmpresa.Close()

        End Try

    End Function

#End Region

#Region "Enviar Aumentos y disminuciones"

    ''' <summary>
    ''' Same flow as Enviar_Comprobacion_Gastos for tbl_AumDis and tbl_AumDisDet, except that NumDoc
    ''' goes through Numero_Sql. The result is never assigned, so it is 0.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
       <WebMethod()> _
       Public Function Enviar_Aumentos_Disminuciones(ByVal datos As Byte(), ByVal datosDetalle As Byte()) As Long

        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        Dim rsAyD As Recordset = RsSerializable.DeserializarRs(datos)

        If rsAyD Is Nothing Then Exit Function

        Dim rsAyDD As Recordset = RsSerializable.DeserializarRs(datosDetalle)

        Dim conEmpresa As New Connection

        conEmpresa = Abrir_Conexion_Empresa()

        Dim rs As New Recordset
        Dim rsDet As Recordset

        While Not rsAyD.EOF

            conEmpresa.BeginTrans()

            Dim errorTran As Boolean = True

            Try

                ' Example: NumDoc 15 yields NumDoc = 15, while A-7 yields NumDoc = 'A-7'.
                conEmpresa.Execute("DELETE FROM  tbl_AumDis WHERE (DAplicContab is NULL or DAplicContab = 0) and SucId = '" + Texto_Sql(sucId) + "' and NumDoc = " & Numero_Sql(rsAyD.Fields("NumDoc").Value), , CommandTypeEnum.adCmdText)

                rs.Open("SELECT * FROM tbl_AumDis WHERE SucId = '" + Texto_Sql(sucId) + "' and NumDoc = " & Numero_Sql(rsAyD.Fields("NumDoc").Value), conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                ' An applied document survives the delete and is skipped, together with its
                ' details.
                If rs.EOF Then

                    rs.AddNew()

                    CopiarRecordset(rsAyD, rs)

                    rs.Update()

                    ' The detail filter uses the same Numero_Sql formatting as the SQL, so numeric
                    ' and text document numbers match in both places.
                    rsAyDD.Filter = "SucId = '" & Texto_Sql(sucId) & "' and NumDoc = " & Numero_Sql(rsAyD.Fields("NumDoc").Value)

                    conEmpresa.Execute("DELETE FROM tbl_AumDisDet " & _
                                       "WHERE SucId = '" & Texto_Sql(sucId) & "' and NumDoc = " & Numero_Sql(rsAyD.Fields("NumDoc").Value), , CommandTypeEnum.adCmdText)

                    rsDet = New Recordset

                    rsDet.Open("SELECT * FROM tbl_AumDisDet " & _
                              "WHERE SucId = '" & Texto_Sql(sucId) & "' and NumDoc = " & Numero_Sql(rsAyD.Fields("NumDoc").Value), conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

                    While Not rsAyDD.EOF

                        rsDet.AddNew()

                        CopiarRecordset(rsAyDD, rsDet)

                        rsDet.Update()

                        rsAyDD.MoveNext()

                    End While

                    ' rsDet is left assigned and gets a new Recordset on the next inserted header.
                    rsDet.Close()

                End If

                rs.Close()

                conEmpresa.CommitTrans()

                errorTran = False

            Catch ex As Exception

                If errorTran Then

                    conEmpresa.RollbackTrans()

                    errorTran = False

                End If

                conEmpresa.Close()

                Throw ex

            End Try

            rsAyD.MoveNext()

        End While

        rsAyD.Close()

        conEmpresa.Close()

    End Function

#End Region

#Region "Recibir aumentos y disminuciones"

    ''' <summary>
    ''' Returns the branch's tbl_AumDis headers, including CueNumProv, or Nothing when the branch
    ''' has none.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    <WebMethod()> _
    Public Function Recibir_Aumentos_Disminuciones() As Byte()

        Validar_Entrada_Sucursal()

        Dim conEmpresa As New Connection

        conEmpresa = Abrir_Conexion_Empresa()

        Try

            Dim rsAyD As New Recordset
            rsAyD.Open("SELECT DAY(PolFecha) AS DIAPOL, MONTH(PolFecha) AS MESPOL, YEAR(PolFecha) AS ANIOPOL, SucId, NumDoc, PolFecha, PolTipo, PolNum, CueNumProv, DAplicContab, DCancel " & _
                         "FROM tbl_AumDis " & _
                         "WHERE SucId = '" & Texto_Sql(sucId) & "' ", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

            If rsAyD.RecordCount = 0 Then

                rsAyD.Close()
                Return Nothing

            Else

                Dim rsAYDS As Byte()
                rsAYDS = RsSerializable.SerializarRs(rsAyD)

                rsAyD.Close()

                Return rsAYDS

            End If
        Catch ex As Exception
            Throw ex
        Finally
            conEmpresa.Close()
        End Try

    End Function

#End Region

#Region "Enviar Bancos y Chequeras"

    ''' <summary>
    ''' Replaces the branch's whole bank catalog (tbl_CatBan) and checkbook catalog (tbl_CatCheq)
    ''' with the rows sent in datos and datosDetalle. The result is never assigned, so it is 0.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
       Public Function Enviar_Bancos_Chequeras(ByVal datos As Byte(), ByVal datosDetalle As Byte()) As Long
        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function
        Dim rsBC As Recordset = RsSerializable.DeserializarRs(datos)
        If rsBC Is Nothing Then Exit Function
        ' An empty bank recordset leaves both stored catalogs untouched, and no connection is
        ' opened.
        If rsBC.RecordCount = 0 Then

        Else
            Dim conEmpresa As New Connection
            conEmpresa = Abrir_Conexion_Empresa()

            ' A single transaction covers both deletes and both inserts, so any failure restores
            ' the previous catalogs.
            conEmpresa.BeginTrans()

            Dim errorTran As Boolean = True

            Try
                ' Both catalogs are deleted for the branch whether or not their rows were ever
                ' used, so the stored data becomes exactly what was sent.
                conEmpresa.Execute("DELETE FROM tbl_CatBan WHERE  SucId = '" & Texto_Sql(sucId) & "'", , CommandTypeEnum.adCmdText)
                conEmpresa.Execute("DELETE FROM tbl_CatCheq WHERE  SucId = '" & Texto_Sql(sucId) & "'", , CommandTypeEnum.adCmdText)

                Dim rsDet As New Recordset

                rsDet.Open("SELECT * FROM tbl_CatBan WHERE SucId = '" & Texto_Sql(sucId) & "'", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                ' Every incoming bank row is copied unfiltered, so the SucId it carries is what
                ' gets stored.
                While Not rsBC.EOF
                    rsDet.AddNew()
                    CopiarRecordset(rsBC, rsDet)
                    rsDet.Update()
                    rsBC.MoveNext()

                End While
                rsDet.Close()
                rsBC.Close()


                Dim rsBCD As Recordset
                ' Deserialized inside the Try, so a failure to read or copy the checkbooks rolls
                ' back the banks as well.
                rsBCD = RsSerializable.DeserializarRs(datosDetalle)

                ' The closed rsDet object is reopened on the checkbook table, and every detail row
                ' is inserted without a per-bank filter.
                rsDet.Open("SELECT * FROM tbl_CatCheq WHERE SucId = '" & Texto_Sql(sucId) & "'", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)
                While Not rsBCD.EOF
                    rsDet.AddNew()
                    CopiarRecordset(rsBCD, rsDet)
                    rsDet.Update()
                    rsBCD.MoveNext()

                End While
                rsDet.Close()
                rsBCD.Close()


                conEmpresa.CommitTrans()
                errorTran = False

            Catch ex As Exception
                If errorTran Then
                    conEmpresa.RollbackTrans()
                    errorTran = False
                End If
                Throw ex

            Finally

                ' Closes the connection after the commit and also after a rollback.
                conEmpresa.Close()

            End Try

        End If

    End Function

#End Region

#Region "Recibir bancos y chequeras"

    ''' <summary>
    ''' Returns the branch's checkbooks with each bank's SAT key, or Nothing when none match.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Bancos_Chequeras() As Byte()

        Validar_Entrada_Sucursal()

        Dim conEmpresa As New Connection

        conEmpresa = Abrir_Conexion_Empresa()

        Try

            Dim rs As New Recordset
            ' The inner join returns only checkbooks whose ChqBanId matches a bank of the same branch
            ' in tbl_catban, and takes cvesat from that bank.
            rs.Open("SELECT tbl_CatCheq.SucId, ChqBanId, ChqBanNoCue, ChqCueNumero,tbl_catban.cvesat FROM tbl_CatCheq inner join tbl_catban on tbl_CatCheq.ChqBanId = tbl_catban.BANID and tbl_CatCheq.SucId = tbl_catban.SucId WHERE tbl_CatCheq.SucId = '" & Texto_Sql(sucId) & "' ", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

            ' Checkbooks whose bank is missing from tbl_catban are excluded by the join, so they
            ' can make this result empty.
            If rs.RecordCount = 0 Then

                rs.Close()
                Return Nothing

            Else

                Dim rsCHS As Byte()
                rsCHS = RsSerializable.SerializarRs(rs)

                rs.Close()

                Return rsCHS

            End If

        Catch ex As Exception

            Throw ex

        Finally

            conEmpresa.Close()

        End Try

    End Function

#End Region

#Region "Enviar cheques y transferencias egresos"

    ''' <summary>
    ''' Stores outgoing checks and transfers with their detail rows, one transaction per check,
    ''' following the same delete-then-insert rule as the other Enviar methods. The result is never
    ''' assigned, so it is 0.
    ''' </summary>
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
     <WebMethod()> _
     Public Function Enviar_Cheques_Transferencias(ByVal datos As Byte(), ByVal datosDetalle As Byte()) As Long

        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        Dim rsCheques As Recordset = RsSerializable.DeserializarRs(datos)

        If rsCheques Is Nothing Then Exit Function

        Dim rsChequesDet As Recordset = RsSerializable.DeserializarRs(datosDetalle)

        Dim conEmpresa As New Connection

        conEmpresa = Abrir_Conexion_Empresa()

        Dim rs As New Recordset
        Dim rsDet As Recordset

        While Not rsCheques.EOF

            conEmpresa.BeginTrans()

            Dim errorTran As Boolean = True

            Try

                ' A check is identified by five values together: branch, TipoEgreso, ChqBanId,
                ' ChqBanNoCue and NoCheque. All five appear in the delete, the select, the detail
                ' filter and the detail delete, so they must stay in step.
                conEmpresa.Execute("DELETE FROM tbl_Cheque " &
                                   "WHERE (DAplicContab is NULL or DAplicContab = 0) and SucId = '" & Texto_Sql(sucId) & "' AND TipoEgreso = '" & Texto_Sql(rsCheques.Fields("TipoEgreso").Value) & "'" &
                                   " AND ChqBanId = '" & Texto_Sql(rsCheques.Fields("ChqBanId").Value) & "' AND ChqBanNoCue = '" & Texto_Sql(rsCheques.Fields("ChqBanNoCue").Value) & "' AND NoCheque = '" & Texto_Sql(rsCheques.Fields("NoCheque").Value) & "'", , CommandTypeEnum.adCmdText)

                rs.Open("SELECT * FROM tbl_Cheque " &
                        "WHERE SucId = '" & Texto_Sql(sucId) & "' AND TipoEgreso = '" & Texto_Sql(rsCheques.Fields("TipoEgreso").Value) & "'" &
                        " AND ChqBanId = '" & Texto_Sql(rsCheques.Fields("ChqBanId").Value) & "' AND ChqBanNoCue = '" & Texto_Sql(rsCheques.Fields("ChqBanNoCue").Value) & "' AND NoCheque = '" & Texto_Sql(rsCheques.Fields("NoCheque").Value) & "'", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                ' If a check already applied to accounting remains, it and its details are left as
                ' stored.
                If rs.EOF Then

                    rs.AddNew()

                    CopiarRecordset(rsCheques, rs)

                    rs.Update()

                    ' Example: for branch S1, type T, bank B, account 100 and check 5, only detail
                    ' rows with those same five values are copied.
                    rsChequesDet.Filter = "SucId = '" & Texto_Sql(sucId) & "' AND TipoEgreso = '" & Texto_Sql(rsCheques.Fields("TipoEgreso").Value) & "'" &
                                   " AND ChqBanId = '" & Texto_Sql(rsCheques.Fields("ChqBanId").Value) & "' AND ChqBanNoCue = '" & Texto_Sql(rsCheques.Fields("ChqBanNoCue").Value) & "' AND NoCheque = '" & Texto_Sql(rsCheques.Fields("NoCheque").Value) & "'"

                    ' Stored details of this check are replaced completely, whether or not the
                    ' detail payload contains rows for it.
                    conEmpresa.Execute("DELETE FROM tbl_ChequeDet " &
                                       "WHERE SucId = '" & Texto_Sql(sucId) & "' AND TipoEgreso = '" & Texto_Sql(rsCheques.Fields("TipoEgreso").Value) & "'" &
                                       " AND ChqBanId = '" & Texto_Sql(rsCheques.Fields("ChqBanId").Value) & "' AND ChqBanNoCue = '" & Texto_Sql(rsCheques.Fields("ChqBanNoCue").Value) & "' AND NoCheque = '" & Texto_Sql(rsCheques.Fields("NoCheque").Value) & "'", , CommandTypeEnum.adCmdText)

                    rsDet = New Recordset

                    rsDet.Open("SELECT * FROM tbl_ChequeDet " &
                               "WHERE SucId = '" & Texto_Sql(sucId) & "' AND TipoEgreso = '" & Texto_Sql(rsCheques.Fields("TipoEgreso").Value) & "'" &
                               " AND ChqBanId = '" & Texto_Sql(rsCheques.Fields("ChqBanId").Value) & "' AND ChqBanNoCue = '" & Texto_Sql(rsCheques.Fields("ChqBanNoCue").Value) & "' AND NoCheque = '" & Texto_Sql(rsCheques.Fields("NoCheque").Value) & "'", conEmpresa, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)

                    While Not rsChequesDet.EOF

                        rsDet.AddNew()

                        CopiarRecordset(rsChequesDet, rsDet)

                        rsDet.Update()

                        rsChequesDet.MoveNext()

                    End While

                    rsDet.Close()

                End If

                rs.Close()

                conEmpresa.CommitTrans()

                errorTran = False

            Catch ex As Exception

                If errorTran Then

                    conEmpresa.RollbackTrans()

                    errorTran = False

                End If

                conEmpresa.Close()

                Throw ex

            End Try

            ' Moves to the next check only after the current one is committed.
            rsCheques.MoveNext()

        End While

        rsCheques.Close()

        conEmpresa.Close()

    End Function

#End Region

End Class
