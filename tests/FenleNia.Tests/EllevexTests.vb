''' <summary>
''' Exercises the Ellevex web service: each fact seeds tables with Sql, then either sends DataTables
''' built by Datos or calls a receiving method, and checks rows with Valores or the returned table
''' with Tabla and Columna. Most Enviar facts follow one pattern: a document already applied in
''' accounting (DAplicContab 1) keeps its header and detail, while an unapplied one is replaced by
''' what is sent. Recibir facts check that only this branch's rows come back, with the poliza date
''' split into DIAPOL, MESPOL and ANIOPOL. Failure facts add a NoExiste column so that a write
''' throws, and expect every seeded row to survive.
''' </summary>
Public Class EllevexTests
    Inherits Prueba

    ''' <summary>
    ''' Date values sent in DataTables are bound as text in the yyyy-MM-dd HH:mm:ss form, so they
    ''' compare equal to the midnight timestamps that the facts seed with Sql.
    ''' </summary>
    Private Shared ReadOnly Dia5 As New Date(2026, 3, 5)
    Private Shared ReadOnly Dia6 As New Date(2026, 3, 6)
    ''' <summary>
    ''' Header columns for Enviar_Ingresos_Entradas and Enviar_Cobranza; the facts send DOCCOBRANZA
    ''' 0 to the first and 1 to the second.
    ''' </summary>
    Private Const Ingreso As String = "SucId,NoDet,FECHA,DIA,MES,ANIO,ACT,SERIE,FOLIOI,FOLIOF,DOCCOBRANZA,Importe"
    ''' <summary>
    ''' Detail columns keyed by branch, NoDet and day; the assertions show that they feed
    ''' tbl_IngOrigen and tbl_IngFormaPago.
    ''' </summary>
    Private Const Detalle As String = "SucId,NoDet,FECHA,DIA,MES,ANIO,Importe"

    <Fact>
    Public Sub Enviar_Ingresos_Entradas_GrabaCadaDiaConSuDetalleYFolios()
        ' Seeds NoDet 9 unapplied on day 6, NoDet 8 applied on day 5, and NoDet 2 applied on day
        ' 6, with an origin row for 9 and for 8. The expected rows show 9 and its origin gone, 8
        ' and its origin kept, and 2 kept as seeded, so only unapplied entries are replaced.
        Sql("INSERT INTO tbl_IngresoVntDet (SucId, Fecha, NoDet, ACT, DAplicContab) VALUES ('" & Suc & "', '2026-03-06 00:00:00', 9, '1', 0), ('" & Suc & "', '2026-03-05 00:00:00', 8, '1', 1), ('" & Suc & "', '2026-03-06 00:00:00', 2, '1', 1);" &
            "INSERT INTO tbl_IngOrigen VALUES ('" & Suc & "', '2026-03-06 00:00:00', 9, 1), ('" & Suc & "', '2026-03-05 00:00:00', 8, 2)")
        Ellevex().Enviar_Ingresos_Entradas(Datos(Ingreso, {Suc, 1L, Dia5, 5, 3, 2026, "0", "A", "10", "12", 0, 100.0}, {Suc, 1L, Dia6, 6, 3, 2026, "0", "A", "13", "", 0, 50.0}, {Suc, 2L, Dia6, 6, 3, 2026, "0", "A", "", "", 0, 70.0}),
                                           Datos(Detalle, {Suc, 1L, Dia5, 5, 3, 2026, 60.0}, {Suc, 1L, Dia5, 5, 3, 2026, 40.0}, {Suc, 1L, Dia6, 6, 3, 2026, 50.0}),
                                           Datos(Detalle, {Suc, 1L, Dia5, 5, 3, 2026, 100.0}, {Suc, 1L, Dia6, 6, 3, 2026, 50.0}))
        ' ACT is stored as 1 although the rows are sent with "0". NoDet 2 keeps its empty seeded
        ' Importe instead of the 70 sent, because its seeded row is applied.
        Assert.Equal("1 2026-03-05 00:00:00 1 100.0,1 2026-03-06 00:00:00 1 50.0,2 2026-03-06 00:00:00 1 ,8 2026-03-05 00:00:00 1 ", Valores("NoDet || ' ' || Fecha || ' ' || ACT || ' ' || IFNULL(Importe, '')", "tbl_IngresoVntDet"))
        Assert.Equal("1 2026-03-05 00:00:00 40.0,1 2026-03-05 00:00:00 60.0,1 2026-03-06 00:00:00 50.0,8 2026-03-05 00:00:00 2.0", Valores("NoDet || ' ' || Fecha || ' ' || Importe", "tbl_IngOrigen"))
        Assert.Equal("1 2026-03-05 00:00:00 100.0,1 2026-03-06 00:00:00 50.0", Valores("NoDet || ' ' || Fecha || ' ' || Importe", "tbl_IngFormaPago"))
        ' The folio range 10 to 12 expands to one row per folio. Folio 13, with an empty end,
        ' gives one row, and the row with no start gives none.
        Assert.Equal("A 10 2026-03-05 00:00:00,A 11 2026-03-05 00:00:00,A 12 2026-03-05 00:00:00,A 13 2026-03-06 00:00:00", Valores("SERIE || ' ' || FOLIO || ' ' || FECHA", "TBL_INGRESOSERIE"))
    End Sub

    <Fact>
    Public Sub Enviar_Cobranza_GrabaElCobroConSuDetalle()
        ' NoDet 9 is an unapplied collection with a detail row, and NoDet 2 is applied with
        ' Importe 5. The expected rows show 9 and its detail gone, and 2 still at 5 although 80 is
        ' sent.
        Sql("INSERT INTO tbl_IngresoVntDet (SucId, Fecha, NoDet, ACT, DOCCOBRANZA) VALUES ('" & Suc & "', '2026-03-05 00:00:00', 9, '1', 1);" &
            "INSERT INTO tbl_IngresoVntDet (SucId, Fecha, NoDet, ACT, DOCCOBRANZA, DAplicContab, Importe) VALUES ('" & Suc & "', '2026-03-05 00:00:00', 2, '1', 1, 1, 5);" &
            "INSERT INTO tbl_CobranzaDet VALUES ('" & Suc & "', '2026-03-05 00:00:00', 9, 1)")
        ' The collection detail is keyed by NoDoc, not NoDet; its two rows for document 1 are both
        ' stored.
        Ellevex().Enviar_Cobranza(Datos(Ingreso, {Suc, 1L, Dia5, 5, 3, 2026, "0", "A", "", "", 1, 70.0}, {Suc, 2L, Dia5, 5, 3, 2026, "0", "A", "", "", 1, 80.0}),
                                  Datos("SucId,NoDoc,FECHA,DIA,MES,ANIO,Importe", {Suc, 1L, Dia5, 5, 3, 2026, 30.0}, {Suc, 1L, Dia5, 5, 3, 2026, 40.0}),
                                  Datos(Detalle, {Suc, 1L, Dia5, 5, 3, 2026, 70.0}))
        Assert.Equal("1 1 70.0,2 1 5.0", Valores("NoDet || ' ' || DOCCOBRANZA || ' ' || Importe", "tbl_IngresoVntDet"))
        Assert.Equal("1 30.0,1 40.0", Valores("NoDoc || ' ' || Importe", "tbl_CobranzaDet"))
        Assert.Equal("1 70.0", Valores("NoDet || ' ' || Importe", "tbl_IngFormaPago"))
    End Sub

    <Fact>
    Public Sub UnFalloAlSubirIngresosOCobranza_DejaLosDiasComoEstaban()
        ' Seeds an unapplied sale 7 with an origin row and a collection 8 with a detail row, which
        ' a successful send for the same day and branch would otherwise be free to change.
        Sql("INSERT INTO tbl_IngresoVntDet (SucId, Fecha, NoDet, ACT, DOCCOBRANZA) VALUES ('" & Suc & "', '2026-03-05 00:00:00', 7, '1', 0), ('" & Suc & "', '2026-03-05 00:00:00', 8, '1', 1);" &
            "INSERT INTO tbl_IngOrigen VALUES ('" & Suc & "', '2026-03-05 00:00:00', 7, 1); INSERT INTO tbl_CobranzaDet VALUES ('" & Suc & "', '2026-03-05 00:00:00', 8, 2)")
        ' One payment table with an extra NoExiste column makes both calls throw. The checks below
        ' expect every seeded row unchanged, so each call's earlier writes are rolled back with
        ' the failing one.
        Dim pagos = Datos(Detalle & ",NoExiste", {Suc, 1L, Dia5, 5, 3, 2026, 70.0, "x"})
        Assert.ThrowsAny(Of Exception)(Sub() Ellevex().Enviar_Ingresos_Entradas(Datos(Ingreso, {Suc, 1L, Dia5, 5, 3, 2026, "0", "A", "", "", 0, 70.0}), Datos(Detalle, {Suc, 1L, Dia5, 5, 3, 2026, 70.0}), pagos))
        Assert.ThrowsAny(Of Exception)(Sub() Ellevex().Enviar_Cobranza(Datos(Ingreso, {Suc, 1L, Dia5, 5, 3, 2026, "0", "A", "", "", 1, 70.0}), Datos("SucId,NoDoc,FECHA,DIA,MES,ANIO,Importe", {Suc, 1L, Dia5, 5, 3, 2026, 70.0}), pagos))
        Assert.Equal("7,8", Valores("NoDet", "tbl_IngresoVntDet"))
        Assert.Equal("7 1.0", Valores("NoDet || ' ' || Importe", "tbl_IngOrigen"))
        Assert.Equal("8 2.0", Valores("NoDoc || ' ' || Importe", "tbl_CobranzaDet"))
    End Sub

    <Fact>
    Public Sub Enviar_Terceros_InsertaOActualizaPorSucursalYClave()
        ' The first send is for another branch and carries CueNumero. The expected table holds
        ' only this branch's P1 and P2, with no account, so the row for the other branch is not
        ' stored, and P1 takes the name from the second send.
        Ellevex().Enviar_Terceros(Datos("SucId,Ad_Id,Nombre,CueNumero", {"otra", "P1", "Uno", "999"}))
        Ellevex().Enviar_Terceros(Datos("SucId,Ad_Id,Nombre", {Suc, "P1", "Uno bis"}, {Suc, "P2", "Dos"}))
        Assert.Equal(Suc & " P1 Uno bis -," & Suc & " P2 Dos -", Valores("SucId || ' ' || Ad_Id || ' ' || Nombre || ' ' || IFNULL(CueNumero, '-')", "tbl_CatAcreDeu"))
    End Sub

    <Fact>
    Public Sub Recibir_Terceros_DevuelveLasCuentasDeLaSucursal()
        ' One row per branch with the same shape; Single() fails unless exactly this branch's row
        ' comes back.
        Sql("INSERT INTO tbl_CatAcreDeu VALUES ('" & Suc & "', 'P1', '2101', '1201', 'Uno'), ('001.002.000.000', 'P2', '2102', '1202', 'Dos')")
        Dim fila = Tabla(Ellevex().Recibir_Terceros()).Rows.Cast(Of DataRow).Single()
        Assert.Equal("P1 2101 1201", fila("Ad_Id") & " " & fila("CueNumero") & " " & fila("CueNumeroAnticipo"))
    End Sub

    <Fact>
    Public Sub Enviar_DocumentosXMLCFDI_InsertaOActualizaPorReferenciaYDetalle()
        ' Both sends use reference R1. The row with NODET 5 keeps IDARCHING 1 and takes b.xml and
        ' "uno", while NODET 6 becomes IDARCHING 2. The WHERE clause shows that the service sets
        ' ENVIADOWEB to 1 and SUCID to the caller's branch, although neither is sent.
        Const Columnas As String = "FECHA,NODET,REFERENCIA,NOMBRE,DESCRIPCION"
        Ellevex().Enviar_DocumentosXMLCFDI(Datos(Columnas, {Dia5, 5L, "R1", "a.xml", DBNull.Value}))
        Ellevex().Enviar_DocumentosXMLCFDI(Datos(Columnas, {Dia5, 5L, "R1", "b.xml", "uno"}, {Dia6, 6L, "R1", "c.xml", DBNull.Value}))
        Assert.Equal("1 2026-03-05 00:00:00 5 b.xml uno,2 2026-03-06 00:00:00 6 c.xml ", Valores("IDARCHING || ' ' || FECHA || ' ' || NODET || ' ' || NOMBRE || ' ' || DESCRIPCION", "TBL_ARCHING WHERE ENVIADOWEB = 1 AND SUCID = '" & Suc & "'"))
    End Sub

    <Fact>
    Public Sub Recibir_DocumentosXMLCFDI_DevuelveLosDeLaSucursal()
        ' The same file is stored for two branches; only this branch's a.xml must come back.
        Sql("INSERT INTO TBL_ARCHING (FECHA, SUCID, NODET, REFERENCIA, NOMBRE, DESCRIPCION, ENVIADOWEB) VALUES ('2026-03-05 00:00:00', '" & Suc & "', 5, 'R1', 'a.xml', '', 1), ('2026-03-05 00:00:00', '001.002.000.000', 5, 'R1', 'b.xml', '', 1)")
        Assert.Equal("a.xml", Columna(Ellevex().Recibir_DocumentosXMLCFDI(), "NOMBRE"))
    End Sub

    <Fact>
    Public Sub Enviar_Nomina_GrabaLaNominaConSuDetalle_YDejaLaAplicada()
        ' Payroll 2 is applied and 1 is not. After sending both, 1 takes "enero" and details 10
        ' and 20 in place of 5, while 2 keeps "contab" and its detail 1 and ignores the 99 sent.
        Sql("INSERT INTO tbl_Nomina (SucId, NoNomina, DAplicContab, Concepto) VALUES ('" & Suc & "', 2, 1, 'contab'), ('" & Suc & "', 1, 0, 'antes'); INSERT INTO tbl_Nomina_Det VALUES ('" & Suc & "', 2, 1), ('" & Suc & "', 1, 5)")
        Ellevex().Enviar_Nomina(Datos("SucId,NoNomina,Concepto", {Suc, 1L, "enero"}, {Suc, 2L, "febrero"}), Datos("SucId,NoNomina,Importe", {Suc, 1L, 10.0}, {Suc, 1L, 20.0}, {Suc, 2L, 99.0}))
        Assert.Equal("1 enero,2 contab", Valores("NoNomina || ' ' || Concepto", "tbl_Nomina"))
        Assert.Equal("1 10.0,1 20.0,2 1.0", Valores("NoNomina || ' ' || Importe", "tbl_Nomina_Det"))
    End Sub

    <Fact>
    Public Sub Recibir_Nomina_DevuelveLasAplicadas()
        ' Only the applied payroll, with its poliza date, returns; its date splits into day 5,
        ' month 3 and the year.
        Sql("INSERT INTO tbl_Nomina (SucId, NoNomina, PolFecha, PolNum, DAplicContab) VALUES ('" & Suc & "', 1, '2026-03-05 00:00:00', 40, 1), ('" & Suc & "', 2, NULL, NULL, 0)")
        Dim fila = Tabla(Ellevex().Recibir_Nomina()).Rows.Cast(Of DataRow).Single()
        Assert.Equal("1 40 5 3 2026", fila("NoNomina") & " " & fila("PolNum") & " " & fila("DIAPOL") & " " & fila("MESPOL") & " " & fila("ANIOPOL"))
    End Sub

    <Fact>
    Public Sub Enviar_EdoCuenta_Bancarios_GrabaElMes_YBorraLoQueYaNoVieneSinConciliar()
        Sql("INSERT INTO TblCuentaBanD (IDBANCO, CHQBANNOCUE, FECHAMOV, Consecutivo, CONCILIA, Importe) VALUES ('B1', 'C1', '2026-03-31 00:00:00', '1', 'C', 1), ('B1', 'C1', '2026-03-31 00:00:00', 'X', '', 2), ('B1', 'C1', '2026-03-31 00:00:00', 'Y', 'C', 3), ('B1', 'C1', '2026-02-28 00:00:00', 'Z', NULL, 4)")
        Dim corte As New Date(2026, 3, 31)
        Ellevex().Enviar_EdoCuenta_Bancarios(Datos("IDBANCO,CHQBANNOCUE,MES,ANIO,FECHAMOV,Completo", {"B1", "C1", 3, 2026, corte, 1}),
                                             Datos("IDBANCO,CHQBANNOCUE,DIA,MES,ANIO,Consecutivo,FECHAMOV,FECHA,Importe,CONCILIA", {"B1", "C1", 5, 3, 2026, "1", corte, corte, 100.0, "Z"}, {"B1", "C1", 6, 3, 2026, "2", corte, corte, 200.0, "Z"}))
        ' The month header is stored once, with the cutoff date and Completo 1.
        Assert.Equal("B1 C1 2026-03-31 00:00:00 1", Valores("IDBANCO || ' ' || CHQBANNOCUE || ' ' || FECHAMOV || ' ' || Completo", "TblCuentaBanG"))
        Assert.Equal("1 2026-03-05 00:00:00 100.0 1 C,2 2026-03-06 00:00:00 200.0 1 -,Y - 3.0 - C,Z - 4.0 - -", Valores("Consecutivo || ' ' || IFNULL(FECHA, '-') || ' ' || Importe || ' ' || IFNULL(ACT, '-') || ' ' || IFNULL(CONCILIA, '-')", "TblCuentaBanD"))
    End Sub

    <Fact>
    Public Sub Recibir_EdoCuenta_Bancarios_DevuelveLasLineasConciliadasDeMesesCompletos()
        Sql("INSERT INTO TblCuentaBanG (IDBANCO, CHQBANNOCUE, FECHAMOV, Completo) VALUES ('B1', 'C1', '2026-03-31 00:00:00', 1), ('B1', 'C1', '2026-02-28 00:00:00', 0);" &
            "INSERT INTO TblCuentaBanD (IDBANCO, CHQBANNOCUE, FECHA, Consecutivo, CONCILIA) VALUES ('B1', 'C1', '2026-03-05 00:00:00', '1', 'C'), ('B1', 'C1', '2026-03-06 00:00:00', '2', NULL), ('B1', 'C1', '2026-02-05 00:00:00', '3', 'C')")
        Dim fila = Tabla(Ellevex().Recibir_EdoCuenta_Bancarios()).Rows.Cast(Of DataRow).Single()
        Assert.Equal("1 C 5 3 2026", fila("Consecutivo") & " " & fila("CONCILIA") & " " & fila("DIAPOL") & " " & fila("MESPOL") & " " & fila("ANIOPOL"))
    End Sub

    <Fact>
    Public Sub Eliminar_Documento_Tercero_BorraElDocumento_SalvoSiEstaAplicadoOSinNumero()
        ' Document 5 is unapplied and has a detail row, a file and a TBL_PASIVPERDET link;
        ' document 6 is applied.
        Sql("INSERT INTO tbl_DocTerc (SucId, NumDoc, DAplicContab) VALUES ('" & Suc & "', 5, 0), ('" & Suc & "', 6, 1); INSERT INTO tbl_DocTercDet VALUES ('" & Suc & "', 5, 1), ('" & Suc & "', 6, 2);" &
            "INSERT INTO tbl_DocTerDetArch VALUES ('" & Suc & "', 5, 'a.pdf'); INSERT INTO TBL_PASIVPERDET VALUES ('" & Suc & "', 5, 'R5')")
        Dim s = Ellevex()
        ' Number 0 and applied document 6 both return False and delete nothing.
        Assert.False(s.Eliminar_Documento_Tercero(0))
        Assert.False(s.Eliminar_Documento_Tercero(6))
        Assert.True(s.Eliminar_Documento_Tercero(5))
        Assert.Equal("6", Valores("NumDoc", "tbl_DocTerc"))
        Assert.Equal("6", Valores("NumDoc", "tbl_DocTercDet"))
        Assert.Equal("", Valores("NumDoc", "tbl_DocTerDetArch"))
        ' The TBL_PASIVPERDET row stays but loses its link: SUCDOC and REFDOC are emptied and
        ' NUMDOC becomes 0.
        Assert.Equal(" 0 ", Valores("SUCDOC || ' ' || NUMDOC || ' ' || REFDOC", "TBL_PASIVPERDET"))
    End Sub

    <Fact>
    Public Sub Eliminar_Cheque_Transferencia_BorraElCheque_SalvoSiEstaAplicadoOLeFaltaClave()
        ' Cheque 10 is unapplied and 11 is applied, each with one detail row, under the same
        ' branch, type, bank and account.
        Sql("INSERT INTO tbl_Cheque (SucId, TipoEgreso, ChqBanId, ChqBanNoCue, NoCheque, DAplicContab) VALUES ('" & Suc & "', 'C', 'B1', 'C1', '10', 0), ('" & Suc & "', 'C', 'B1', 'C1', '11', 1);" &
            "INSERT INTO tbl_ChequeDet VALUES ('" & Suc & "', 'C', 'B1', 'C1', '10', 1), ('" & Suc & "', 'C', 'B1', 'C1', '11', 2)")
        Dim s = Ellevex()
        ' An empty cheque number returns False before anything is deleted; the remaining rows
        ' below confirm it.
        Assert.False(s.Eliminar_Cheque_Transferencia("B1", "C1", "", "C"))
        Assert.False(s.Eliminar_Cheque_Transferencia("B1", "C1", "11", "C"))
        Assert.True(s.Eliminar_Cheque_Transferencia("B1", "C1", "10", "C"))
        Assert.Equal("11", Valores("NoCheque", "tbl_Cheque"))
        Assert.Equal("11", Valores("NoCheque", "tbl_ChequeDet"))
    End Sub

    <Fact>
    Public Sub Eliminar_Comprobacion_Gastos_BorraLaComprobacion_SalvoSiEstaAplicadaOSinNumero()
        ' G1 has DAplicContab NULL, which counts as unapplied here, so it can be deleted.
        Sql("INSERT INTO tbl_CompGastos (SucId, NumDoc, DAplicContab) VALUES ('" & Suc & "', 'G1', NULL), ('" & Suc & "', 'G2', 1); INSERT INTO tbl_CompGastosDet VALUES ('" & Suc & "', 'G1', 1), ('" & Suc & "', 'G2', 2)")
        Dim s = Ellevex()
        Assert.False(s.Eliminar_Comprobacion_Gastos(""))
        Assert.False(s.Eliminar_Comprobacion_Gastos("G2"))
        Assert.True(s.Eliminar_Comprobacion_Gastos("G1"))
        Assert.Equal("G2", Valores("NumDoc", "tbl_CompGastos"))
        Assert.Equal("G2", Valores("NumDoc", "tbl_CompGastosDet"))
    End Sub

    ' Stores in documentos a posted document 1 and an unposted 2 of the branch and a posted 3 of another; gives
    ' "key PolNum DIAPOL/MESPOL/ANIOPOL" for each row that recibir returns.
    Private Function Recibe(documentos As String, clave As String, recibir As Func(Of Byte())) As String
        ' The other branch's row is posted too, so its absence from the results shows the branch
        ' filter and not the posted filter.
        Sql("INSERT INTO " & documentos & " (SucId, " & clave & ", PolFecha, PolNum, DAplicContab) VALUES ('" & Suc & "', '1', '2026-03-05 00:00:00', 40, 1), ('" & Suc & "', '2', NULL, NULL, 0), ('001.002.000.000', '3', '2026-03-05 00:00:00', 41, 1)")
        ' An unposted row has no PolNum and no poliza date, so it prints as "2  //".
        Return String.Join(",", Tabla(recibir.Invoke()).Rows.Cast(Of DataRow).Select(Function(r) $"{r(clave)} {r("PolNum")} {r("DIAPOL")}/{r("MESPOL")}/{r("ANIOPOL")}"))
    End Function

    <Fact>
    Public Sub Enviar_Documentos_Terceros_GrabaElDocumentoConSuDetalle_YDejaElAplicado()
        ' String.Replace is case-sensitive, so only the "SUC" placeholders become the branch key
        ' and the SucId column names stay intact.
        Sql("INSERT INTO tbl_DocTerc (SucId, NumDoc, DAplicContab, Concepto) VALUES ('SUC', 6, 1, 'contab'), ('SUC', 5, 0, 'antes'); INSERT INTO tbl_DocTercDet VALUES ('SUC', 5, 1), ('SUC', 6, 2)".Replace("SUC", Suc))
        Ellevex().Enviar_Documentos_Terceros(Datos("SucId,NumDoc,Concepto", {Suc, 5L, "nuevo"}, {Suc, 6L, "otro"}), Datos("SucId,NumDoc,Importe", {Suc, 5L, 10.0}, {Suc, 5L, 20.0}, {Suc, 6L, 99.0}))
        Assert.Equal("5 nuevo,6 contab", Valores("NumDoc || ' ' || Concepto", "tbl_DocTerc"))
        Assert.Equal("5 10.0,5 20.0,6 2.0", Valores("NumDoc || ' ' || Importe", "tbl_DocTercDet"))
    End Sub

    <Fact>
    Public Sub Recibir_Documentos_Terceros_DevuelveLosDeLaSucursal()
        ' Both of this branch's documents come back, posted or not, and the other branch's
        ' document does not.
        Assert.Equal("1 40 5/3/2026,2  //", Recibe("tbl_DocTerc", "NumDoc", AddressOf Ellevex().Recibir_Documentos_Terceros))
    End Sub

    <Fact>
    Public Sub Enviar_Comprobacion_Gastos_GrabaLaComprobacionConSuDetalle_YDejaLaAplicada()
        Sql("INSERT INTO tbl_CompGastos (SucId, NumDoc, DAplicContab, Concepto) VALUES ('SUC', 'G2', 1, 'contab'), ('SUC', 'G1', 0, 'antes'); INSERT INTO tbl_CompGastosDet VALUES ('SUC', 'G1', 1), ('SUC', 'G2', 2)".Replace("SUC", Suc))
        ' Same pattern as for third-party documents: G1, which is unapplied, is replaced; G2,
        ' which is applied, keeps "contab" and its detail 2.
        Ellevex().Enviar_Comprobacion_Gastos(Datos("SucId,NumDoc,Concepto", {Suc, "G1", "nuevo"}, {Suc, "G2", "otro"}), Datos("SucId,NumDoc,Importe", {Suc, "G1", 10.0}, {Suc, "G1", 20.0}, {Suc, "G2", 99.0}))
        Assert.Equal("G1 nuevo,G2 contab", Valores("NumDoc || ' ' || Concepto", "tbl_CompGastos"))
        Assert.Equal("G1 10.0,G1 20.0,G2 2.0", Valores("NumDoc || ' ' || Importe", "tbl_CompGastosDet"))
    End Sub

    <Fact>
    Public Sub Recibir_Comprobacion_Gastos_DevuelveLasDeLaSucursal()
        Assert.Equal("1 40 5/3/2026,2  //", Recibe("tbl_CompGastos", "NumDoc", AddressOf Ellevex().Recibir_Comprobacion_Gastos))
    End Sub

    <Fact>
    Public Sub Enviar_Aumentos_Disminuciones_GrabaElDocumentoConSuDetalle_YDejaElAplicado()
        ' Document 6 is applied and keeps "contab" and its detail; document 5 is replaced by the
        ' two sent detail rows.
        Sql("INSERT INTO tbl_AumDis (SucId, NumDoc, DAplicContab, Concepto) VALUES ('SUC', 6, 1, 'contab'), ('SUC', 5, 0, 'antes'); INSERT INTO tbl_AumDisDet VALUES ('SUC', 5, 1), ('SUC', 6, 2)".Replace("SUC", Suc))
        Ellevex().Enviar_Aumentos_Disminuciones(Datos("SucId,NumDoc,Concepto", {Suc, 5L, "nuevo"}, {Suc, 6L, "otro"}), Datos("SucId,NumDoc,Importe", {Suc, 5L, 10.0}, {Suc, 5L, 20.0}, {Suc, 6L, 99.0}))
        Assert.Equal("5 nuevo,6 contab", Valores("NumDoc || ' ' || Concepto", "tbl_AumDis"))
        Assert.Equal("5 10.0,5 20.0,6 2.0", Valores("NumDoc || ' ' || Importe", "tbl_AumDisDet"))
    End Sub

    <Fact>
    Public Sub Recibir_Aumentos_Disminuciones_DevuelveLosDeLaSucursal()
        Assert.Equal("1 40 5/3/2026,2  //", Recibe("tbl_AumDis", "NumDoc", AddressOf Ellevex().Recibir_Aumentos_Disminuciones))
    End Sub

    <Fact>
    Public Sub Enviar_Bancos_Chequeras_ReemplazaLosDeLaSucursal()
        ' This branch has bank B9 with checkbook C9; the other branch has B8. Sending B1 and B2
        ' must drop B9 and C9 and leave B8 alone.
        Sql("INSERT INTO tbl_CatBan VALUES ('SUC', 'B9', '009', 'Viejo'), ('001.002.000.000', 'B8', '008', 'Otro'); INSERT INTO tbl_CatCheq VALUES ('SUC', 'B9', 'C9', '1109')".Replace("SUC", Suc))
        Ellevex().Enviar_Bancos_Chequeras(Datos("SucId,BANID,cvesat,Nombre", {Suc, "B1", "002", "Uno"}, {Suc, "B2", "012", "Dos"}), Datos("SucId,ChqBanId,ChqBanNoCue,ChqCueNumero", {Suc, "B1", "C1", "1101"}))
        ' The branch key is spelled out in full, so this expected text relies on Suc being
        ' 001.001.000.000.
        Assert.Equal("001.001.000.000 B1 002,001.001.000.000 B2 012,001.002.000.000 B8 008", Valores("SucId || ' ' || BANID || ' ' || cvesat", "tbl_CatBan"))
        Assert.Equal("B1 C1 1101", Valores("ChqBanId || ' ' || ChqBanNoCue || ' ' || ChqCueNumero", "tbl_CatCheq"))
    End Sub

    <Fact>
    Public Sub Recibir_Bancos_Chequeras_DevuelveLasChequerasConLaClaveSatDeSuBanco()
        ' Checkbook C1 has its bank B1 in this branch, C7's bank B7 has no catalog row, and C2
        ' belongs to the other branch. Only C1 returns, with cvesat 002 from this branch's B1, not
        ' 099 from the other branch's B1.
        Sql("INSERT INTO tbl_CatBan VALUES ('SUC', 'B1', '002', 'Uno'), ('001.002.000.000', 'B1', '099', 'Otro'); INSERT INTO tbl_CatCheq VALUES ('SUC', 'B1', 'C1', '1101'), ('SUC', 'B7', 'C7', '1107'), ('001.002.000.000', 'B1', 'C2', '1102')".Replace("SUC", Suc))
        Dim fila = Tabla(Ellevex().Recibir_Bancos_Chequeras()).Rows.Cast(Of DataRow).Single()
        Assert.Equal("B1 C1 1101 002", fila("ChqBanId") & " " & fila("ChqBanNoCue") & " " & fila("ChqCueNumero") & " " & fila("cvesat"))
    End Sub

    <Fact>
    Public Sub Enviar_Cheques_Transferencias_GrabaElChequeConSuDetalle_YDejaElAplicado()
        Sql(("INSERT INTO tbl_Cheque (SucId, TipoEgreso, ChqBanId, ChqBanNoCue, NoCheque, DAplicContab, Concepto) VALUES ('SUC', 'C', 'B1', 'C1', '11', 1, 'contab'), ('SUC', 'C', 'B1', 'C1', '10', 0, 'antes');" &
            "INSERT INTO tbl_ChequeDet VALUES ('SUC', 'C', 'B1', 'C1', '10', 1), ('SUC', 'C', 'B1', 'C1', '11', 2)").Replace("SUC", Suc))
        ' Shared key prefix; cheques are matched on all five key columns, and the last column
        ' differs between header and detail.
        Const Cheque As String = "SucId,TipoEgreso,ChqBanId,ChqBanNoCue,NoCheque,"
        Ellevex().Enviar_Cheques_Transferencias(Datos(Cheque & "Concepto", {Suc, "C", "B1", "C1", "10", "nuevo"}, {Suc, "C", "B1", "C1", "11", "otro"}),
                                                Datos(Cheque & "Importe", {Suc, "C", "B1", "C1", "10", 10.0}, {Suc, "C", "B1", "C1", "10", 20.0}, {Suc, "C", "B1", "C1", "11", 99.0}))
        Assert.Equal("10 nuevo,11 contab", Valores("NoCheque || ' ' || Concepto", "tbl_Cheque"))
        Assert.Equal("10 10.0,10 20.0,11 2.0", Valores("NoCheque || ' ' || Importe", "tbl_ChequeDet"))
    End Sub

    <Fact>
    Public Sub Enviar_ChequesTransferencias_Archivos_ReemplazaLosDeCadaCheque()
        ' Cheque 10's old file gives way to a.pdf and b.pdf, 11 is new, and 12, which is not sent,
        ' keeps its file.
        Sql("INSERT INTO TBL_CHEQUEARCH VALUES ('SUC', 'B1', 'C1', '10', 'viejo.pdf'), ('SUC', 'B1', 'C1', '12', 'otro.pdf')".Replace("SUC", Suc))
        Ellevex().Enviar_ChequesTransferencias_Archivos(Datos("SucId,CHQBANID,CHQBANNOCUE,NOCHEQUE,Archivo", {Suc, "B1", "C1", "10", "a.pdf"}, {Suc, "B1", "C1", "10", "b.pdf"}, {Suc, "B1", "C1", "11", "c.pdf"}))
        Assert.Equal("10 a.pdf,10 b.pdf,11 c.pdf,12 otro.pdf", Valores("NOCHEQUE || ' ' || Archivo", "TBL_CHEQUEARCH"))
    End Sub

    <Fact>
    Public Sub Recibir_Cheques_Transferencias_DevuelveLosDeLaSucursal()
        Assert.Equal("1 40 5/3/2026,2  //", Recibe("tbl_Cheque", "NoCheque", AddressOf Ellevex().Recibir_Cheques_Transferencias))
    End Sub

    <Fact>
    Public Sub Enviar_Cargos_Abonos_Bancarios_GrabaElMovimientoConSuDetalle_YDejaElAplicado()
        Sql("INSERT INTO tbl_RetDep_Banco (SucId, NoDoc, DAplicContab, Concepto) VALUES ('SUC', '16', 1, 'contab'), ('SUC', '15', 0, 'antes'); INSERT INTO tbl_RetDep_BancoDet VALUES ('SUC', '15', 1), ('SUC', '16', 2)".Replace("SUC", Suc))
        Ellevex().Enviar_Cargos_Abonos_Bancarios(Datos("SucId,NoDoc,Concepto", {Suc, "15", "nuevo"}, {Suc, "16", "otro"}), Datos("SucId,NoDoc,Importe", {Suc, "15", 10.0}, {Suc, "15", 20.0}, {Suc, "16", 99.0}))
        Assert.Equal("15 nuevo,16 contab", Valores("NoDoc || ' ' || Concepto", "tbl_RetDep_Banco"))
        Assert.Equal("15 10.0,15 20.0,16 2.0", Valores("NoDoc || ' ' || Importe", "tbl_RetDep_BancoDet"))
    End Sub

    <Fact>
    Public Sub Recibir_Cargos_Abonos_Bancarios_DevuelveLosAplicados()
        ' Unlike the other Recibe facts, only the posted document 1 returns here; unposted
        ' document 2 is left out.
        Assert.Equal("1 40 5/3/2026", Recibe("tbl_RetDep_Banco", "NoDoc", AddressOf Ellevex().Recibir_Cargos_Abonos_Bancarios))
    End Sub

    <Fact>
    Public Sub Enviar_Traspasos_Entre_Bancos_GrabaLosTraspasos_YDejaElAplicado()
        ' Document 2 is applied with Importe 1, and document 1 is unapplied with Importe 5.
        Sql("INSERT INTO tbl_Traspasos (SucId, NoDoc, DAplicContab, Importe) VALUES ('SUC', '2', 1, 1), ('SUC', '1', 0, 5)".Replace("SUC", Suc))
        Ellevex().Enviar_Traspasos_Entre_Bancos(Datos("SucId,NoDoc,Importe", {"otra", "1", 10.0}, {Suc, "2", 20.0}, {Suc, "3", 30.0}))
        ' The row sent for "otra" is stored under this branch as 1 with Importe 10, replacing the
        ' unapplied 5. Applied document 2 keeps 1 instead of 20, and 3 is added.
        Assert.Equal("SUC 1 10.0,SUC 2 1.0,SUC 3 30.0".Replace("SUC", Suc), Valores("SucId || ' ' || NoDoc || ' ' || Importe", "tbl_Traspasos"))
    End Sub

    <Fact>
    Public Sub Recibir_Traspasos_Entre_Bancos_DevuelveLosDeLaSucursal()
        Assert.Equal("1 40 5/3/2026,2  //", Recibe("tbl_Traspasos", "NoDoc", AddressOf Ellevex().Recibir_Traspasos_Entre_Bancos))
    End Sub

    <Fact>
    Public Sub Enviar_Resumen_Ingresos_GrabanCadaDia_SalvoElDeVentasAplicadas()
        ' Day 6 has an applied sale, and tbl_Gasto has 9 on day 5 and 8 on day 6. The same days
        ' and detail go to all three methods.
        Sql("INSERT INTO tbl_IngresoVntDet (SucId, Fecha, NoDet, DAplicContab) VALUES ('SUC', '2026-03-06 00:00:00', 1, 1); INSERT INTO tbl_Gasto VALUES ('SUC', '2026-03-05 00:00:00', 9), ('SUC', '2026-03-06 00:00:00', 8)".Replace("SUC", Suc))
        Dim dias = Datos("DIA,MES,ANIO", {5, 3, 2026}, {6, 3, 2026})
        Dim detalle = Datos("SucId,FECHA,DIA,MES,ANIO,CueNumero,Importe", {Suc, Dia5, 5, 3, 2026, "1101", 10.0}, {Suc, Dia5, 5, 3, 2026, "1102", 20.0}, {Suc, Dia6, 6, 3, 2026, "1103", 30.0})
        Dim s = Ellevex()
        s.Enviar_Resumen_Ingresos_Aplicaciones_Bancos(dias, detalle)
        s.Enviar_Resumen_Ingresos_Gastos(dias, detalle)
        s.Enviar_Resumen_Ingresos_Retiros(dias, detalle)
        ' Only day 5 is written to each table, and day 5's old gasto 9 is replaced by 10 and 20.
        ' Day 6 is skipped whole because its sales are applied, so its gasto 8 stays.
        Assert.Equal("2026-03-05 00:00:00 10.0,2026-03-05 00:00:00 20.0", Valores("Fecha || ' ' || Importe", "tbl_IngAplicacion"))
        Assert.Equal("2026-03-05 00:00:00 10.0,2026-03-05 00:00:00 20.0,2026-03-06 00:00:00 8.0", Valores("Fecha || ' ' || Importe", "tbl_Gasto"))
        Assert.Equal("1101 10.0,1102 20.0", Valores("CueNumero || ' ' || Importe", "tbl_Retiro"))
    End Sub

    <Fact>
    Public Sub Recibir_Ingresos_Entradas_DevuelveCadaPolizaDeVentasDeLaSucursalUnaVez()
        ' NoDet 1 and 2 share poliza 4, dated day 7; NoDet 3 on day 6 is unposted; the last row
        ' belongs to the other branch.
        Sql(("INSERT INTO tbl_IngresoVntDet (SucId, Fecha, NoDet, PolFecha, PolNum, DAplicContab) VALUES ('SUC', '2026-03-05 00:00:00', 1, '2026-03-07 00:00:00', 4, 1), ('SUC', '2026-03-05 00:00:00', 2, '2026-03-07 00:00:00', 4, 1)," &
            "('SUC', '2026-03-06 00:00:00', 3, NULL, NULL, 0), ('001.002.000.000', '2026-03-05 00:00:00', 4, '2026-03-07 00:00:00', 5, 1)").Replace("SUC", Suc))
        Dim filas = Tabla(Ellevex().Recibir_Ingresos_Entradas()).Rows.Cast(Of DataRow).Select(Function(r) $"{r("DIA")}/{r("MES")}/{r("ANIO")} {r("DIAPOL")} {r("PolNum")}")
        ' Poliza 4 returns once for day 5 with DIAPOL 7 from its poliza date, and the unposted day
        ' 6 returns with empty poliza fields. OrderBy keeps the check independent of the service's
        ' row order.
        Assert.Equal("5/3/2026 7 4,6/3/2026  ", String.Join(",", filas.OrderBy(Function(f) f)))
    End Sub
End Class
