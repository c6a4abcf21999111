Imports System.Web

Imports System.Web.Services
Imports System.Web.Services.Protocols


Imports ConffyaFunciones
Imports System.Xml.Serialization

Imports ADODB
Imports System.Runtime.CompilerServices


Partial Public Class ServicioWebConffya
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Upserts the header rows from datos into tbl_CatGrOrigAplic and then the detail rows from
    ''' datosDetalle into tbl_CatOrigAplic, all inside one transaction, so a failure on any row
    ''' leaves both tables unchanged. The Long result is never assigned, so callers always get 0 and
    ''' learn about failure only through an exception.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Origenes_Aplicaciones(ByVal datos() As Byte, ByVal datosDetalle() As Byte) As Long


        ' Runs before anything else, so a rejected call never deserializes data or opens a
        ' connection.
        Validar_Entrada_Sucursal()

        ' Nothing sent means there is no work to do: the method returns 0 without opening a
        ' connection.
        If datos Is Nothing Then Exit Function

        Dim rc As ADODB.Recordset
        Dim rcDestino As ADODB.Recordset


        rc = RsSerializable.DeserializarRs(datos)
        If rc Is Nothing Then Exit Function
        ' An empty header set ends the call here, so any detail rows in datosDetalle are not
        ' processed either.
        If rc.RecordCount = 0 Then Exit Function


        Dim cnEmpresa As New ADODB.Connection
        cnEmpresa = Abrir_Conexion_Empresa()
        ' The transaction starts only after the input checks, so the early exits above never leave
        ' a transaction open.
        cnEmpresa.BeginTrans()

        ' Tracks whether a commit or rollback is still owed, so the Catch rolls back only while
        ' the transaction is open.
        Dim enTrans As Boolean = True

        Try
            ' A single destination recordset serves every key lookup; it is closed at the end of
            ' each pass so Open can be called on it again.
            rcDestino = New ADODB.Recordset
            Do While Not rc.EOF
                ' Looks the row up by its key pair. Appending "" turns a Null field into an empty
                ' string, and doubling quotes keeps a value like O'Neil in one literal: it becomes
                ' 'O''Neil'.
                rcDestino.Open("SELECT * FROM tbl_CatGrOrigAplic WHERE GR_ORIAPLI = '" & Replace(rc.Fields("GR_ORIAPLI").Value & "", "'", "''") & "' AND ID_GRUPO = '" & Replace(rc.Fields("ID_GRUPO").Value & "", "'", "''") & "'", cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                ' No match means an insert; otherwise the copied values overwrite the existing
                ' row. Either way the group ends up matching the sender's copy.
                If rcDestino.EOF Then rcDestino.AddNew()
                CopiarRecordset(rc, rcDestino)
                rcDestino.Update()
                rcDestino.Close()
                rc.MoveNext()
            Loop

            rc.Close()

            Dim rcdet As ADODB.Recordset = RsSerializable.DeserializarRs(datosDetalle)

            ' The detail key adds ID_ORIAPLI, so each detail row updates or inserts exactly the
            ' one row with the same three key values.
            Do While Not rcdet.EOF
                rcDestino.Open("SELECT * FROM tbl_CatOrigAplic WHERE GR_ORIAPLI = '" & Replace(rcdet.Fields("GR_ORIAPLI").Value & "", "'", "''") & "' AND ID_GRUPO = '" & Replace(rcdet.Fields("ID_GRUPO").Value & "", "'", "''") & "' and ID_ORIAPLI = '" & Replace(rcdet.Fields("ID_ORIAPLI").Value & "", "'", "''") & "'", cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                If rcDestino.EOF Then rcDestino.AddNew()
                CopiarRecordset(rcdet, rcDestino)
                rcDestino.Update()
                rcDestino.Close()
                rcdet.MoveNext()
            Loop

            rcdet.Close()

            cnEmpresa.CommitTrans()
            enTrans = False
        Catch ex As Exception
            ' Rolls back both tables' changes before rethrowing. The Finally still closes the
            ' connection after the rethrow.
            If enTrans Then
                cnEmpresa.RollbackTrans()
                enTrans = False
            End If
            Throw ex
        Finally
            cnEmpresa.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the whole group table in datos and the whole detail table in datosDetalle,
    ''' serialized. If the group table is empty, both ByRef arguments keep whatever the caller
    ''' passed, and the detail table is not read.
    ''' </summary>
    <WebMethod()> _
         <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_Origenes_Aplicaciones(ByRef datos() As Byte, ByRef datosDetalle() As Byte) As Long

        Validar_Entrada_Sucursal()

        Dim cnEmpresa As New ADODB.Connection
        cnEmpresa = Abrir_Conexion_Empresa()

        Try
            Dim rc As New ADODB.Recordset

            ' A read-only cursor is enough here, because the rows are only serialized and never
            ' edited.
            rc.Open("SELECT * FROM tbl_CatGrOrigAplic", cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rc.RecordCount = 0 Then
                rc.Close()
                Exit Function
            End If

            datos = RsSerializable.SerializarRs(rc)
            rc.Close()


            rc.Open("SELECT tbl_CatOrigAplic.* FROM tbl_CatOrigAplic", cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            datosDetalle = RsSerializable.SerializarRs(rc)
            rc.Close()

        Catch ex As Exception
            Throw ex
        Finally
            cnEmpresa.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns every row of tblCatAgrupador as serialized bytes, or Nothing when the table is
    ''' empty, since the function result is never assigned on that path.
    ''' </summary>
    <WebMethod()> _
        <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
        Public Function Recibir_Agrupadores() As Byte()

        Validar_Entrada_Sucursal()

        Dim cnEmpresa As New ADODB.Connection
        cnEmpresa = Abrir_Conexion_Empresa()

        Try
            Dim rc As New ADODB.Recordset

            rc.Open("SELECT * FROM  tblCatAgrupador ", cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rc.RecordCount = 0 Then
                rc.Close()
                Exit Function
            End If

            Recibir_Agrupadores = RsSerializable.SerializarRs(rc)
            rc.Close()

        Catch ex As Exception
            Throw ex
        Finally
            cnEmpresa.Close()
        End Try

    End Function


    ''' <summary>
    ''' Works like Recibir_Agrupadores, but for tblCatTiposPol: the result is Nothing when the table
    ''' has no rows.
    ''' </summary>
    <WebMethod()> _
           <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
     Public Function Recibir_Tipos_Poliza() As Byte()

        Validar_Entrada_Sucursal()

        Dim cnEmpresa As New ADODB.Connection
        cnEmpresa = Abrir_Conexion_Empresa()

        Try
            Dim rc As New ADODB.Recordset

            rc.Open("SELECT * FROM  tblCatTiposPol", cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rc.RecordCount = 0 Then
                rc.Close()
                Exit Function
            End If

            Recibir_Tipos_Poliza = RsSerializable.SerializarRs(rc)
            rc.Close()

        Catch ex As Exception
            Throw ex
        Finally
            cnEmpresa.Close()
        End Try

    End Function


    ''' <summary>
    ''' Sends back the finished policies of the calling branch (Pendiente = 0 and the current sucId)
    ''' and their detail lines. With no such policies, both ByRef arguments are left as passed.
    ''' </summary>
    <WebMethod()> _
        <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
        Public Function Recibir_Polizas(ByRef datos() As Byte, ByRef datosDetalle() As Byte) As Long

        Validar_Entrada_Sucursal()

        Dim cnEmpresa As New ADODB.Connection
        cnEmpresa = Abrir_Conexion_Empresa()

        Try
            Dim rc As New ADODB.Recordset
            ' DAY, MONTH and YEAR of CpoFecha are added as separate columns ahead of the table's
            ' own columns. A CpoFecha on the 5th of March gives DIAPOL 5 and MESPOL 3.
            rc.Open("SELECT DAY(CpoFecha) AS DIAPOL, MONTH(CpoFecha) AS MESPOL, YEAR(CpoFecha) AS ANIOPOL, tbl_Poliza.* FROM tbl_Poliza WHERE Pendiente = 0 and SucId = '" & sucId & "' ", cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rc.RecordCount = 0 Then
                rc.Close()
                Exit Function
            End If

            datos = RsSerializable.SerializarRs(rc)
            rc.Close()

            ' The inner select repeats the header filter, so the detail covers only lines of the
            ' policies already placed in datos. They are matched on type, number and date
            ' together.
            rc.Open("SELECT DAY(TBLUNIPOLIZAS.CpoFecha) AS DIAPOL, MONTH(TBLUNIPOLIZAS.CpoFecha) AS MESPOL, YEAR(TBLUNIPOLIZAS.CpoFecha) AS ANIOPOL, TBLUNIPOLIZAS.* FROM TBLUNIPOLIZAS INNER JOIN (SELECT * FROM tbl_Poliza WHERE Pendiente = 0 and SucId = '" & sucId & "') as P " & _
                    " ON TBLUNIPOLIZAS.CpoTipo = P.CpoTipo AND TBLUNIPOLIZAS.CpoNumero = P.CpoNumero AND TBLUNIPOLIZAS.CpoFecha = P.CpoFecha", _
                    cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            datosDetalle = RsSerializable.SerializarRs(rc)
            rc.Close()

        Catch ex As Exception
            Throw ex
        Finally
            cnEmpresa.Close()
        End Try

    End Function

 
    ''' <summary>
    ''' Replaces the expense-voucher file records for each document number that appears in datos.
    ''' Each document gets its own transaction: delete the existing rows for this branch and NumDoc,
    ''' then insert the incoming ones.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Comprobacion_Gastos_Archivos(ByVal datos() As Byte) As Long


        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        Dim rc As ADODB.Recordset
        Dim rcArchivos As ADODB.Recordset


        rc = RsSerializable.DeserializarRs(datos)
        If rc Is Nothing Then Exit Function

        ' The clone shares the deserialized rows with rc but has its own cursor and filter.
        ' Filtering it in the loop therefore does not move rc, which keeps walking every row.
        rcArchivos = rc.Clone(LockTypeEnum.adLockUnspecified)

        Dim cnEmpresa As New ADODB.Connection
        cnEmpresa = Abrir_Conexion_Empresa()

        Dim numDoc As String = ""

        Do While Not rc.EOF

            ' A new transaction starts only when NumDoc changes. For incoming rows A, A, B there
            ' are two transactions, and the second A row is skipped. If A shows up again later,
            ' the filter still picks up all of A's rows, so repeating the delete and insert gives
            ' the same result.
            If numDoc <> rc.Fields("NumDoc").Value Then

                numDoc = rc.Fields("NumDoc").Value

                cnEmpresa.BeginTrans()

                Dim enTrans As Boolean = True

                Try

                    cnEmpresa.Execute("DELETE FROM tbl_CompGastosArch WHERE SucId = '" & sucId & "' and NumDoc = '" & Replace(rc.Fields("NumDoc").Value & "", "'", "''") & "'", , CommandTypeEnum.adCmdText)

                    ' Only incoming rows whose SucId equals the current branch are inserted. Rows
                    ' for the document with any other SucId are still covered by the delete above,
                    ' but they are dropped.
                    rcArchivos.Filter = "SucId = '" & sucId & "' and NumDoc = '" & Replace(rc.Fields("NumDoc").Value & "", "'", "''") & "'"
                    Dim rcDest As New ADODB.Recordset
                    rcDest.Open("SELECT * FROM tbl_CompGastosArch WHERE SucId = '" & sucId & "' and NumDoc = '" & Replace(rc.Fields("NumDoc").Value & "", "'", "''") & "'", cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)


                    ' The filtered clone holds exactly this document's rows, so each one is
                    ' appended as a new record after the delete.
                    Do While Not rcArchivos.EOF
                        rcDest.AddNew()
                        CopiarRecordset(rcArchivos, rcDest)
                        rcDest.Update()
                        rcArchivos.MoveNext()
                    Loop

                    rcDest.Close()


                    cnEmpresa.CommitTrans()
                    enTrans = False

                Catch ex As Exception

                    If enTrans Then
                        cnEmpresa.RollbackTrans()
                        enTrans = False
                    End If
                    ' There is no Finally at this level, so the connection is closed here before
                    ' rethrowing. Documents committed earlier in the loop stay committed.
                    cnEmpresa.Close()
                    Throw ex

                End Try

            End If

            rc.MoveNext()

        Loop

        rc.Close()

        cnEmpresa.Close()

    End Function

    ''' <summary>
    ''' Same per-document replace as Enviar_Comprobacion_Gastos_Archivos, but against
    ''' tbl_DocTerDetArch and with a numeric NumDoc.
    ''' </summary>
    <WebMethod()> _
        <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
        Public Function Enviar_Documentos_Terceros_Archivos(ByVal datos() As Byte) As Long


        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        Dim rc As ADODB.Recordset
        Dim rcArchivos As ADODB.Recordset


        rc = RsSerializable.DeserializarRs(datos)
        If rc Is Nothing Then Exit Function

        rcArchivos = rc.Clone(LockTypeEnum.adLockUnspecified)

        Dim cnEmpresa As New ADODB.Connection
        cnEmpresa = Abrir_Conexion_Empresa()

        ' NumDoc is numeric here. The tracker starts at 0 and the value goes into the SQL and the
        ' filter without quotes.
        Dim numDoc As Long = 0

        Do While Not rc.EOF

            If numDoc <> rc.Fields("NumDoc").Value Then

                numDoc = rc.Fields("NumDoc").Value

                cnEmpresa.BeginTrans()

                Dim enTrans As Boolean = True

                Try

                    cnEmpresa.Execute("DELETE FROM tbl_DocTerDetArch WHERE SucId = '" & sucId & "' and NumDoc = " & rc.Fields("NumDoc").Value, , CommandTypeEnum.adCmdText)

                    rcArchivos.Filter = "SucId = '" & sucId & "' and NumDoc = " & rc.Fields("NumDoc").Value
                    Dim rcDest As New ADODB.Recordset
                    rcDest.Open("SELECT * FROM tbl_DocTerDetArch WHERE SucId = '" & sucId & "' and NumDoc = " & rc.Fields("NumDoc").Value, cnEmpresa, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdText)


                    Do While Not rcArchivos.EOF
                        rcDest.AddNew()
                        CopiarRecordset(rcArchivos, rcDest)
                        rcDest.Update()
                        rcArchivos.MoveNext()
                    Loop

                    rcDest.Close()


                    cnEmpresa.CommitTrans()
                    enTrans = False

                Catch ex As Exception

                    If enTrans Then
                        cnEmpresa.RollbackTrans()
                        enTrans = False
                    End If
                    cnEmpresa.Close()
                    Throw ex

                End Try

            End If

            rc.MoveNext()

        Loop

        rc.Close()

        cnEmpresa.Close()

    End Function

    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Archivos_Comprobacion_Gastos(ByVal datos() As Byte, ByVal NombreArchivo As String) As Long

        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        ' Hands the bytes to ArchivoSerializable along with the company and year taken from the
        ' branch header, so the file is stored under that company and year. The result is always
        ' 0.
        ArchivoSerializable.DeserializarArchivo(datos, sucursal.Empresa, sucursal.Anio, NombreArchivo)

    End Function

    <WebMethod()> _
     <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_Archivos_Documentos_Terceros(ByVal datos() As Byte, ByVal NombreArchivo As String) As Long

        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        ArchivoSerializable.DeserializarArchivo(datos, sucursal.Empresa, sucursal.Anio, NombreArchivo)

    End Function

    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
Public Function Enviar_Archivo(ByVal datos() As Byte, ByVal NombreArchivo As String) As Long

        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        ArchivoSerializable.DeserializarArchivo(datos, sucursal.Empresa, sucursal.Anio, NombreArchivo)

    End Function

    <WebMethod()> _
<SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
Public Function Enviar_ArchivoEn(ByVal datos() As Byte, ByVal NombreArchivo As String, ByVal CarpetaDestino As String) As Long

        Validar_Entrada_Sucursal()

        If datos Is Nothing Then Exit Function

        ' Differs from Enviar_Archivo only in passing a caller-chosen destination folder through
        ' to the storage call.
        ArchivoSerializable.DeserializarArchivoEn(datos, sucursal.Empresa, sucursal.Anio, NombreArchivo, CarpetaDestino)

    End Function

    <WebMethod()> _
<SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
Public Function Recibir_Archivo(ByVal NombreArchivo As String) As Byte()

        Validar_Entrada_Sucursal()

        Dim Ruta As String

        ' For Empresa 7 and file x.pdf, this builds the settings root, then CONTABLE\007-, the
        ' year, \ArchPolizas\x.pdf. The "000" format pads the company number to three digits.
        Ruta = My.Settings.UbicacionConffya & _
                "CONTABLE\" & Format(sucursal.Empresa, "000") & "-" & sucursal.Anio & _
                "\ArchPolizas\" & NombreArchivo

        ' Checks the requested path against the ArchPolizas folder itself, so a name like
        ' ..\otro.txt that resolves outside that folder raises an exception before anything is
        ' read.
        Validar_Ruta_En_Carpeta(My.Settings.UbicacionConffya & _
                "CONTABLE\" & Format(sucursal.Empresa, "000") & "-" & sucursal.Anio & _
                "\ArchPolizas\", Ruta)

        Recibir_Archivo = ArchivoSerializable.SerializarArchivo(Ruta)

    End Function

    <WebMethod()> _
<SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
Public Function DescargarArchivo(ByVal NombreArchivo As String, ByVal CarpetaDestino As String) As Byte()

        Validar_Entrada_Sucursal()

        Dim Ruta As String

        Ruta = My.Settings.UbicacionConffya & _
                "CONTABLE\" & Format(sucursal.Empresa, "000") & "-" & sucursal.Anio & _
                "\" & CarpetaDestino & "\" & NombreArchivo

        ' The check uses the company-year folder, not CarpetaDestino. Any subfolder under the
        ' company-year folder is accepted, but a path that climbs above it is rejected.
        Validar_Ruta_En_Carpeta(My.Settings.UbicacionConffya & _
                "CONTABLE\" & Format(sucursal.Empresa, "000") & "-" & sucursal.Anio & "\", Ruta)

        DescargarArchivo = ArchivoSerializable.SerializarArchivo(Ruta)

    End Function

    <WebMethod()> _
   <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Recibir_ArchivoEn(ByVal NombreArchivo As String, ByVal CarpetaDestino As String) As Byte()

        Validar_Entrada_Sucursal()

        Dim Ruta As String

        Ruta = My.Settings.UbicacionConffya & _
                "CONTABLE\" & Format(sucursal.Empresa, "000") & "-" & sucursal.Anio & _
                "\" & CarpetaDestino & "\" & NombreArchivo

        Validar_Ruta_En_Carpeta(My.Settings.UbicacionConffya & _
                "CONTABLE\" & Format(sucursal.Empresa, "000") & "-" & sucursal.Anio & "\", Ruta)

        Recibir_ArchivoEn = ArchivoSerializable.SerializarArchivo(Ruta)

    End Function

    ''' <summary>
    ''' Throws UnauthorizedAccessException unless Ruta, once fully resolved, lies inside Carpeta.
    ''' Returning normally means the path passed the check.
    ''' </summary>
    Private Sub Validar_Ruta_En_Carpeta(ByVal Carpeta As String, ByVal Ruta As String)

        ' GetFullPath collapses segments like "..", so the comparison is made on the resolved path
        ' rather than on the raw text.
        Dim carpetaCompleta As String = System.IO.Path.GetFullPath(Carpeta)
        ' The trailing separator stops a sibling folder from passing: without it, root\007-X would
        ' match the prefix of root\007-XY\file.
        If Not carpetaCompleta.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            carpetaCompleta &= System.IO.Path.DirectorySeparatorChar
        End If

        Dim rutaCompleta As String = System.IO.Path.GetFullPath(Ruta)
        ' The comparison is ordinal and ignores case, in line with how Windows paths compare.
        ' Differences in letter case alone do not reject a path.
        If Not rutaCompleta.StartsWith(carpetaCompleta, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("La ruta solicitada no pertenece a la carpeta de la empresa.")
        End If

    End Sub

    ''' <summary>
    ''' Fills one destination row from the source row without calling Update, so the caller must
    ''' still AddNew or position the row first and then save it.
    ''' </summary>
    Friend Sub CopiarRecordsetArching(ByRef rcOrigen As Recordset, ByRef rcDestino As Recordset)

        rcDestino.Fields("FECHA").Value = rcOrigen.Fields("FECHA").Value
        ' The branch id comes from the current session, not from the source row, so whatever sucId
        ' the sender supplied is replaced.
        rcDestino.Fields("sucId").Value = sucId
        rcDestino.Fields("NODET").Value = rcOrigen.Fields("NODET").Value
        rcDestino.Fields("REFERENCIA").Value = rcOrigen.Fields("REFERENCIA").Value
        rcDestino.Fields("NOMBRE").Value = rcOrigen.Fields("NOMBRE").Value
        ' A Null DESCRIPCION is stored as an empty string, so the destination never receives Null
        ' in this column.
        If rcOrigen.Fields("DESCRIPCION").Value IsNot DBNull.Value Then
            rcDestino.Fields("DESCRIPCION").Value = rcOrigen.Fields("DESCRIPCION").Value
        Else
            rcDestino.Fields("DESCRIPCION").Value = ""
        End If
        ' Every row copied through here is marked with ENVIADOWEB set to 1.
        rcDestino.Fields("ENVIADOWEB").Value = 1

    End Sub

    ''' <summary>
    ''' Copies source fields by name into rcDestino, calling AddNew first when esNuevo is set. It
    ''' does not call Update.
    ''' </summary>
    Private Sub CopiarRecordsetEsp(ByRef rcOrigen As Recordset, ByRef rcDestino As Recordset, ByRef esNuevo As Boolean)

        If esNuevo Then rcDestino.AddNew()

        Dim cp As Integer
        For cp = 0 To rcOrigen.Fields.Count - 1
            ' Null source values are skipped entirely, so on an existing row the destination keeps
            ' its current value for that field.
            If rcOrigen.Fields(cp).Value IsNot DBNull.Value Then
                ' UCase makes the column match case-insensitive. Values are still written through
                ' the source's own field name.
                Select Case UCase(rcOrigen.Fields(cp).Name)
                    ' ID is never copied, whether the row is new or existing.
                    Case "ID"
                    ' These three columns are set only when the row is inserted. On an update the
                    ' destination keeps its own values for them.
                    Case "NOMBRE", "VALIDACION", "VALIDO"
                        If esNuevo Then
                            rcDestino.Fields(rcOrigen.Fields(cp).Name).Value = rcOrigen.Fields(cp).Value
                        End If
                    Case Else
                        rcDestino.Fields(rcOrigen.Fields(cp).Name).Value = rcOrigen.Fields(cp).Value
                End Select

            End If
        Next

      End Sub

End Class
