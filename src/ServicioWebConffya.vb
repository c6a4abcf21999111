Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports ADODB
Imports System.Linq

Partial Public Class ServicioWebConffya
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' SOAP header bound by name through the SoapHeader attributes on the web methods; it stays
    ''' Nothing when the caller sends no header, which Validar_Entrada_Sucursal rejects.
    ''' </summary>
    Public sucursal As Informacion_Sucursal
    ''' <summary>
    ''' Branch key built by Validar_Entrada_Sucursal; it is empty until that runs, so every method
    ''' that reads it must validate first.
    ''' </summary>
    Friend sucId As String
#Region "Funciones Privadas"

    ''' <summary>
    ''' Resolves both paths to absolute form, so ".." segments are collapsed, then trims trailing
    ''' separators. The path passes only if it equals the base or starts with base plus a separator,
    ''' compared ignoring case. The added separator stops "C:\a\b2" from counting as inside
    ''' "C:\a\b".
    ''' </summary>
    Private Shared Function RutaDentroDe(ByVal ruta As String, ByVal carpetaBase As String) As Boolean
        Dim raiz As String = IO.Path.GetFullPath(carpetaBase).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim completa As String = IO.Path.GetFullPath(ruta).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Return String.Equals(completa, raiz, StringComparison.OrdinalIgnoreCase) OrElse completa.StartsWith(raiz & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Copies the current row of rcOrigen into the current row of rcDestino, matching fields by
    ''' name. Key and reconciliation columns and the split day/month/year columns are not copied.
    ''' Each date column is rebuilt from its three parts instead. rcDestino must contain every
    ''' copied column name, or ADO raises an error.
    ''' </summary>
    Friend Sub CopiarRecordset(ByRef rcOrigen As ADODB.Recordset, ByRef rcDestino As ADODB.Recordset)
        For i As Integer = 0 To rcOrigen.Fields.Count - 1
            ' Null source values are skipped, so the destination keeps whatever value it already
            ' had.
            If IsDBNull(rcOrigen.Fields(i).Value) Then Continue For
            Select Case UCase(rcOrigen.Fields(i).Name)
                Case "CUENUMERO"
                    Continue For
                Case "CUENUMEROANTICIPO"
                    Continue For
                Case "ID"
                    Continue For
                Case "CONCILIA"
                    Continue For
                Case "ACT"
                    ' An ACT of "0" is written as "1"; any other value is copied unchanged.
                    If rcOrigen.Fields("ACT").Value = "0" Then
                        rcDestino.Fields("ACT").Value = "1"
                    Else
                        rcDestino.Fields("ACT").Value = rcOrigen.Fields("ACT").Value
                    End If
                ' This case has no statements and Visual Basic cases do not fall through, so DIA
                ' is left uncopied, just like the skipped columns below.
                Case "DIA"
                Case "MES"
                    Continue For
                Case "ANIO"
                    Continue For
                Case "DIAING"
                    Continue For
                Case "MESING"
                    Continue For
                Case "ANIOING"
                    Continue For
                Case "ANIOMOV"
                    Continue For
                Case "MESMOV"
                    Continue For
                Case "DIAMOV"
                    Continue For
                Case "DIADOC"
                    Continue For
                Case "MESDOC"
                    Continue For
                Case "ANIODOC"
                    Continue For
                Case "DIAINICIO"
                    Continue For
                Case "MESINICIO"
                    Continue For
                Case "ANIOINICIO"
                    Continue For
                Case "DIAFIN"
                    Continue For
                Case "MESFIN"
                    Continue For
                Case "ANIOFIN"
                    Continue For
                Case "FECHA"
                    With rcDestino.Fields("FECHA")
                        ' Built from ANIO, MES and DIA of the same source row. If any part is null
                        ' or out of range, such as month 13, the conversion or the Date
                        ' constructor throws.
                        Dim fecha As Date = New Date(rcOrigen.Fields("ANIO").Value, rcOrigen.Fields("MES").Value, rcOrigen.Fields("DIA").Value)
                        .Value = fecha
                    End With
                Case "INGFECHA"
                    With rcDestino.Fields("INGFECHA")
                        Dim fecha As Date = New Date(rcOrigen.Fields("ANIOING").Value, rcOrigen.Fields("MESING").Value, rcOrigen.Fields("DIAING").Value)

                        .Value = fecha
                    End With
                Case "FECHAING"
                    With rcDestino.Fields("FECHAING")
                        Dim fecha As Date = New Date(rcOrigen.Fields("ANIOING").Value, rcOrigen.Fields("MESING").Value, rcOrigen.Fields("DIAING").Value)
                        .Value = fecha
                    End With
                Case "FECMOV"
                    With rcDestino.Fields("FECMOV")
                        Dim fecha As Date = New Date(rcOrigen.Fields("ANIOMOV").Value, rcOrigen.Fields("MESMOV").Value, rcOrigen.Fields("DIAMOV").Value)
                        .Value = fecha
                    End With
                Case "FECHADOC"
                    With rcDestino.Fields("FECHADOC")
                        Dim fecha As Date = New Date(rcOrigen.Fields("ANIODOC").Value, rcOrigen.Fields("MESDOC").Value, rcOrigen.Fields("DIADOC").Value)
                        .Value = fecha
                    End With
                Case "FECHAINICIO"
                    With rcDestino.Fields("FECHAINICIO")
                        Dim fecha As Date = New Date(rcOrigen.Fields("ANIOINICIO").Value, rcOrigen.Fields("MESINICIO").Value, rcOrigen.Fields("DIAINICIO").Value)
                        .Value = fecha
                    End With
                Case "FECHAFIN"
                    With rcDestino.Fields("FECHAFIN")
                        Dim fecha As Date = New Date(rcOrigen.Fields("ANIOFIN").Value, rcOrigen.Fields("MESFIN").Value, rcOrigen.Fields("DIAFIN").Value)
                        .Value = fecha
                    End With
                ' The source value is replaced by the validated caller's sucId, so every copied
                ' row is stamped with the branch that sent it.
                Case "SUCID"
                    rcDestino.Fields("sucId").Value = sucId
                Case Else
                    rcDestino.Fields(rcOrigen.Fields(i).Name).Value = rcOrigen.Fields(i).Value
            End Select

        Next

    End Sub
#End Region


#Region "Funciones de Conexión a las bases de datos"
    ''' <summary>
    ''' On success it returns True. On failure the exception is rethrown, so the caller gets a SOAP
    ''' fault rather than False.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Validar_Sucursal() As Boolean
        Try
            Validar_Entrada_Sucursal()
            Return True
        Catch ex As Exception
            Validar_Sucursal = False
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Checks run in order: header present, branch id and key non-empty, year and company non-zero,
    ''' then the database lookup. Each failure throws a client-fault SoapException. Only after all
    ''' checks pass is sucId set.
    ''' </summary>
    Friend Sub Validar_Entrada_Sucursal()
        If sucursal Is Nothing Then
            Throw New SoapException("No existe información de la sucursal", SoapException.ClientFaultCode)
        End If
        If sucursal.Id_Sucursal = 0 Or sucursal.Clave.Length = 0 Then
            Throw New SoapException("Información de la sucursal vacia", SoapException.ClientFaultCode)
        End If
        If sucursal.Anio = 0 Or sucursal.Empresa = 0 Then
            Throw New SoapException("Información de la empresa vacia", SoapException.ClientFaultCode)
        End If

        If VerificarSucursal(sucursal) = False Then

            Throw New SoapException("Verifique los datos de comunicación de la sucursal", SoapException.ClientFaultCode)
        End If

        sucId = Right(Format(sucursal.Empresa, "000"), 3) & "." & Format(sucursal.Id_Sucursal, "000") & ".000.000"
    End Sub

    ''' <summary>
    ''' Looks up company, branch and key in tblSucursal of BDAcceso.mdb, an Access file opened
    ''' through Jet. It returns True when at least one row matches. The settings folder is
    ''' concatenated directly with the file name, so it must end with a separator.
    ''' </summary>
    Private Function VerificarSucursal(ByRef sucursal As Informacion_Sucursal) As Boolean
        Dim paso As String = ""
        Try
            ' paso records the last step reached, so the wrapped error message shows where the
            ' failure happened.
            paso = "Linea 1"
            Dim cn As New ADODB.Connection
            With cn
                If .State Then .Close()

                paso = "Linea 2"
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient

                Dim archivoBD As String = "BDAcceso.mdb"
                paso = "Linea 3" & My.Settings.UbicacionBaseSucursales & archivoBD
                .Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & My.Settings.UbicacionBaseSucursales & archivoBD & ";Persist Security Info=False")
            End With

            paso = "Linea 4"
            ' Single quotes in Clave are doubled to keep it one SQL literal. Empresa and
            ' Id_Sucursal are inserted as numbers without quotes.
            Dim Consulta As String = "SELECT TOP 1 Empresa FROM tblSucursal WHERE Empresa =" & sucursal.Empresa & " AND Sucursal = " & sucursal.Id_Sucursal & " AND Clave = '" & Replace(sucursal.Clave, "'", "''") & "'"

            Dim rs As New ADODB.Recordset
            paso = "Linea 5"
            rs.Open(Consulta, cn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly, ADODB.CommandTypeEnum.adCmdText)
            VerificarSucursal = Not rs.EOF
            rs.Close()
            cn.Close()
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception carrying the step label, so the
            ' original exception type is lost.
            Throw New Exception("No se puede verificar la sucursal " & paso & " ERROR: " & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' The database name is "CON" plus the company padded to three digits plus the year padded to
    ''' four. For example, Empresa 42 and Anio 9 give "CON0420009".
    ''' </summary>
    Friend Function Abrir_Conexion_Empresa() As Connection
        'Esta funcion determina la base de datos a la que se va acoplar

        'Al tener definida la bd a la que se va acoplar abre una conexión con ella
        Dim NomBd As String = "CON" & Format(sucursal.Empresa, "000") & Format(sucursal.Anio, "0000")
        Return Abrir_Conexion(NomBd)
    End Function

    ''' <summary>
    ''' Opens a SQL Server connection through SQLOLEDB using server and credentials from settings,
    ''' with a 60-second timeout. The caller owns the returned connection and must close it.
    ''' </summary>
    Private Function Abrir_Conexion(ByVal Basedatos As String) As Connection
        Dim cn As New Connection
        With cn
            .CursorLocation = CursorLocationEnum.adUseClientBatch
            .ConnectionTimeout = 60
            Dim Conec As String
            Conec = "Provider=SQLOLEDB.1;" & "Initial Catalog=" & Basedatos & ";Data Source=" & My.Settings.SQLServerServidor & "; User ID=" & My.Settings.SQLServerUsuario & ";Password='" & My.Settings.SQLServerContrasenia & "'"
            .Open(Conec)
            Return cn
        End With
    End Function

#End Region


#Region "Funciones de ServicioWeb de consumo"

    ''' <summary>
    ''' Returns 0 when datos is Nothing and 1 after the bytes are handed on for writing. In both
    ''' cases the target folder has already been checked and created.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function SubirArchivo(ByVal datos() As Byte, ByVal NombreArchivo As String, ByVal CarpetaDestino As String) As Long

        Validar_Entrada_Sucursal()

        ' The root is UbicacionConffya\CONTABLE\ plus the three-digit company, a dash and the
        ' unpadded year, for example "…CONTABLE\042-9".
        Dim raiz As String = My.Settings.UbicacionConffya & "CONTABLE\" & Format(sucursal.Empresa, "000") & "-" & sucursal.Anio
        Dim dir As String = raiz & "\" & CarpetaDestino
        ' An empty CarpetaDestino resolves to the root itself and is allowed. When NombreArchivo
        ' is Nothing, only the folder is checked.
        If Not RutaDentroDe(dir, raiz) OrElse (NombreArchivo IsNot Nothing AndAlso Not RutaDentroDe(dir & "\" & NombreArchivo, dir)) Then
            Throw New SoapException("Ruta de destino no válida", SoapException.ClientFaultCode)
        End If
        ' The folder is created before datos is tested, so a call with no data still leaves the
        ' directory in place.
        If Not IO.Directory.Exists(dir) Then
            IO.Directory.CreateDirectory(dir)
        End If

        If datos Is Nothing Then
            Return 0
        End If

        ' Receives the raw name and folder arguments, not the checked dir path.
        ArchivoSerializable.DeserializarArchivoEn(datos, sucursal.Empresa, sucursal.Anio, NombreArchivo, CarpetaDestino)
        Return 1

    End Function

    ''' <summary>
    ''' Each row of the deserialized recordset is matched against TBL_ARCHIVOSCFD by this branch's
    ''' sucId and NOMBRE, then written back with Update. It returns 0 for missing or
    ''' undeserializable data and 1 once all rows are processed.
    ''' </summary>
    <WebMethod()> _
    <SoapHeader("sucursal", Direction:=SoapHeaderDirection.In)> _
    Public Function Enviar_DocumentosCFDI(ByVal datos() As Byte) As Long

        Validar_Entrada_Sucursal()

        If datos Is Nothing Then
            Return 0
        End If

        Dim rs As ADODB.Recordset = RsSerializable.DeserializarRs(datos)
        If rs Is Nothing Then
            Return 0
        End If

        Dim cn As New Connection
        ' The freshly created Connection is discarded and replaced by the open company connection.
        cn = Abrir_Conexion_Empresa()

        Try

            Dim Consulta As String
            ' rcE is reused: it is opened and closed once per source row.
            Dim rcE As ADODB.Recordset = New Recordset, esNuevo As Boolean

            Do While rs.EOF = False
                Consulta = "SELECT * FROM TBL_ARCHIVOSCFD WHERE SUCID = '" & sucId & "' AND NOMBRE ='" & Replace(Convert.ToString(rs.Fields("NOMBRE").Value), "'", "''") & "' "
                rcE.Open(Consulta, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CommandTypeEnum.adCmdUnspecified)
                ' esNuevo is True when no row exists yet for this branch and name.
                esNuevo = rcE.EOF
                CopiarRecordsetEsp(rs, rcE, esNuevo)
                rcE.Update()
                rcE.Close()
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is closed whether the loop finishes or throws.
            cn.Close()
        End Try
        Return 1

    End Function

#End Region

End Class
