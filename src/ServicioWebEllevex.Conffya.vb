Imports ADODB

' The branch check, the company connection and the copy rules are ServicioWebConffya's: this service
' hands it its sucursal header and takes its sucId.
Partial Public Class ServicioWebEllevex

    Private ReadOnly conffya As New ServicioWebConffya

    Private Sub Validar_Entrada_Sucursal()
        conffya.sucursal = sucursal
        conffya.Validar_Entrada_Sucursal()
        sucId = conffya.sucId
    End Sub

    Private Function Abrir_Conexion_Empresa() As Connection
        Return conffya.Abrir_Conexion_Empresa()
    End Function

    Private Sub CopiarRecordset(ByRef rcOrigen As Recordset, ByRef rcDestino As Recordset)
        conffya.CopiarRecordset(rcOrigen, rcDestino)
    End Sub

    Private Sub CopiarRecordsetArching(ByRef rcOrigen As Recordset, ByRef rcDestino As Recordset)
        conffya.CopiarRecordsetArching(rcOrigen, rcDestino)
    End Sub

End Class
