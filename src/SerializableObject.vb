Imports System.IO
Imports System.Xml.Serialization
Imports ADODB

''' <summary>
''' SOAP header the client sends with branch id, key, company and year; the web methods declare it
''' inbound through SoapHeader("sucursal").
''' </summary>
Public Class Informacion_Sucursal : Inherits System.Web.Services.Protocols.SoapHeader
    Public Id_Sucursal As Long
    Public Clave As String
    Public Empresa As Long
    Public Anio As Long
End Class

Public Class RsSerializable

    ''' <summary>
    ''' Saves the recordset into an in-memory ADO stream in ADO's default persistence format and
    ''' returns all of its bytes; DeserializarRs reverses this, so the receiving side must also read
    ''' the bytes with ADO.
    ''' </summary>
    Public Shared Function SerializarRs(rs As ADODB.Recordset) As Byte()
        Dim memStream As New ADODB.Stream
        rs.Save(memStream)
        ' Save leaves the position at the end of the stream, so without rewinding Read would
        ' return no bytes.
        memStream.Position = 0
        SerializarRs = memStream.Read(memStream.Size)
        memStream.Close()
    End Function

    ''' <summary>
    ''' Writes the bytes into a new binary stream and opens a recordset from it, so the result is
    ''' built from the saved data alone rather than from a database connection.
    ''' </summary>
    Public Shared Function DeserializarRs(datos As Byte()) As ADODB.Recordset
        Dim MemS As New ADODB.Stream
        MemS.Open()
        ' The stream must be binary before Write can accept a byte array, and Type can only be
        ' changed at position 0, which is where the stream sits right after Open.
        MemS.Type = StreamTypeEnum.adTypeBinary
        MemS.Write(datos)
        MemS.Position = 0
        Dim rs As New ADODB.Recordset
        rs.Open(MemS)
        Return rs
    End Function

End Class
Public Class ArchivoSerializable

    ''' <summary>
    ''' Resolves both paths to absolute form, which collapses any .. segments, and accepts the path
    ''' only if it equals the base or starts with the base plus a separator, ignoring case. Example:
    ''' base C:\D\Pol and ruta C:\D\Pol\..\x.txt resolve to C:\D\Pol and C:\D\x.txt, so the result
    ''' is False. Appending the separator stops C:\D\PolX from counting as inside C:\D\Pol.
    ''' </summary>
    Private Shared Function RutaDentroDe(ruta As String, carpetaBase As String) As Boolean
        Dim raiz As String = Path.GetFullPath(carpetaBase).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim completa As String = Path.GetFullPath(ruta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Return String.Equals(completa, raiz, StringComparison.OrdinalIgnoreCase) OrElse completa.StartsWith(raiz & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function
   
    ''' <summary>
    ''' Returns Nothing, not an empty array, when the file does not exist, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Shared Function SerializarArchivo(RutaArchivo As String) As Byte()
        'SERIALIZA ARCHIVO EN UN ARRAY DE BINARIOS
        If My.Computer.FileSystem.FileExists(RutaArchivo) = False Then
            Return Nothing
        End If
        Try
            Dim Binario() As Byte = My.Computer.FileSystem.ReadAllBytes(RutaArchivo)
            Return Binario
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Writes the bytes into ArchPolizas under the company-year folder and returns the full path.
    ''' It returns an empty string when datos is Nothing, when the name escapes that folder, or when
    ''' an existing file can't be deleted. Empresa is padded to three digits, so 7 becomes 007. The
    ''' folder is not created here.
    ''' </summary>
    Public Shared Function DeserializarArchivo(datos As Byte(), Empresa As Long, Anio As Long, NombreArchivo As String) As String

        Try
            If datos Is Nothing Then
                Return ""
            End If
            'GRABAR PÓLIZA
            Dim CarpetaPolizas As String = My.Settings.UbicacionConffya & "CONTABLE\" & Format(Empresa, "000") & "-" & Anio & "\ArchPolizas"
            Dim archivo As String = CarpetaPolizas & "\" & NombreArchivo
            ' A name such as ..\otro.txt resolves outside ArchPolizas and is rejected before any
            ' file is touched.
            If Not RutaDentroDe(archivo, CarpetaPolizas) Then
                Return ""
            End If

            Try
                If My.Computer.FileSystem.FileExists(archivo) Then My.Computer.FileSystem.DeleteFile(archivo)
            Catch ex As Exception
                Return ""
            End Try
            My.Computer.FileSystem.WriteAllBytes(archivo, datos, False)
            Return archivo
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Works like DeserializarArchivo but writes into a caller-chosen subfolder of the company-year
    ''' root, which it creates when missing. It runs two containment checks: CarpetaDestino must
    ''' stay under the root, and NombreArchivo must stay under that subfolder.
    ''' </summary>
    Public Shared Function DeserializarArchivoEn(datos As Byte(), Empresa As Long, Anio As Long, NombreArchivo As String, CarpetaDestino As String) As String

        Try
            If datos Is Nothing Then
                Return ""
            End If
            'GRABAR ARCHIVO
            Dim Raiz As String = My.Settings.UbicacionConffya & "CONTABLE\" & Format(Empresa, "000") & "-" & Anio
            Dim Directorio As String = Raiz & "\" & CarpetaDestino
            If Not RutaDentroDe(Directorio, Raiz) Then
                Return ""
            End If
            ' Carpeta keeps the folder path, because Directorio gets the file name appended next
            ' and the second check needs the folder alone as its base.
            Dim Carpeta As String = Directorio
            Try
                If My.Computer.FileSystem.DirectoryExists(Directorio) = False Then My.Computer.FileSystem.CreateDirectory(Directorio)
            Catch ex As Exception
                Return ""
            End Try

            Directorio &= "\" & NombreArchivo
            If Not RutaDentroDe(Directorio, Carpeta) Then
                Return ""
            End If

            Try
                If My.Computer.FileSystem.FileExists(Directorio) Then My.Computer.FileSystem.DeleteFile(Directorio)
            Catch ex As Exception
                Return ""
            End Try

            My.Computer.FileSystem.WriteAllBytes(Directorio, datos, False)
            Return Directorio
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
