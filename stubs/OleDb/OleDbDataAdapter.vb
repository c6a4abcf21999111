' Stand-in for the one member of System.Data.OleDb.OleDbDataAdapter that the code calls, Fill(DataTable,
' Object), which under Mono always throws PlatformNotSupportedException. It is compiled into the
' FenleNia assembly, where it takes the place of System.Data's class (see README).
Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter

        ' Adds the recordset's fields as columns, where the table lacks them, and its rows from the
        ' current one to the end; returns how many rows it added.
        Public Function Fill(dataTable As DataTable, ADODBRecordSet As Object) As Integer
            Dim rs As ADODB.Recordset = ADODBRecordSet
            For i As Integer = 0 To rs.Fields.Count - 1
                If Not dataTable.Columns.Contains(rs.Fields(i).Name) Then dataTable.Columns.Add(rs.Fields(i).Name, GetType(Object))
            Next
            Dim filas As Integer = 0
            Do Until rs.EOF
                Dim fila As DataRow = dataTable.NewRow()
                For i As Integer = 0 To rs.Fields.Count - 1
                    fila(rs.Fields(i).Name) = rs.Fields(i).Value
                Next
                dataTable.Rows.Add(fila)
                filas += 1
                rs.MoveNext()
            Loop
            Return filas
        End Function

    End Class

End Namespace
