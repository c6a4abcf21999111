' Stand-in for ADODB.Stream (see README): bytes in memory, where Recordset.Save writes (leaving the
' position after what it wrote) and Recordset.Open reads.

Public Class Stream
    Private datos As IO.MemoryStream

    Public Property Type As StreamTypeEnum = StreamTypeEnum.adTypeText

    Public Sub Open()
        datos = New IO.MemoryStream
    End Sub

    Public Sub Write(Buffer As Byte())
        datos.Write(Buffer, 0, Buffer.Length)
    End Sub

    Public Property Position As Integer
        Get
            Return CInt(datos.Position)
        End Get
        Set(value As Integer)
            datos.Position = value
        End Set
    End Property

    Public ReadOnly Property Size As Integer
        Get
            Return CInt(datos.Length)
        End Get
    End Property

    Public Function Read(NumBytes As Integer) As Byte()
        Dim leidos(Math.Min(NumBytes, Size - Position) - 1) As Byte
        datos.Read(leidos, 0, leidos.Length)
        Return leidos
    End Function

    Public Sub Close()
        datos = Nothing
    End Sub

    ' The bytes themselves, for Recordset.Save (a closed stream is opened) and Recordset.Open.
    Friend Function Contenido() As IO.MemoryStream
        If datos Is Nothing Then Open()
        Return datos
    End Function
End Class
