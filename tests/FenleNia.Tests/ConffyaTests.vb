''' <summary>
''' Exercises the Conffya web service with the folder Carpeta and the database that Sql and Valores
''' reach: each fact seeds rows or files, calls one method on a service built by Conffya(), and
''' checks the rows, the files or the returned bytes. Several facts set Cabecera.Clave to "otra"
''' after a first call, so a later call on a newly built service fails header validation with a
''' client SoapException. The file facts work under the company-and-year folder CONTABLE/001-2026.
''' The database facts check both the rows that change and the rows that must stay as they were.
''' </summary>
Public Class ConffyaTests
    Inherits Prueba

    ''' <summary>
    ''' The folder that Enviar_Archivo, Enviar_Archivos_Comprobacion_Gastos,
    ''' Enviar_Archivos_Documentos_Terceros and Recibir_Archivo write to and read from, so the facts
    ''' can check the files directly.
    ''' </summary>
    Private ReadOnly Polizas As String = Carpeta & "CONTABLE/001-2026/ArchPolizas/"

    <Fact>
    Public Sub Validar_Sucursal_PasaUnaSucursalRegistradaYRechazaOtraClave()
        ' The first call passes with the registered key, so the fault after the key changes comes
        ' from the key alone and not from the branch or the folder.
        Assert.True(Conffya().Validar_Sucursal())
        Cabecera.Clave = "otra"
        Dim ex = Assert.Throws(Of SoapException)(Sub() Conffya().Validar_Sucursal())
        Assert.Equal(SoapException.ClientFaultCode, ex.Code)
    End Sub

    <Fact>
    Public Sub Validar_Entrada_Sucursal_RechazaCadaFaltaEnAmbosServicios()
        ' Each entry breaks one requirement while the other fields stay valid: no branch at all,
        ' an empty key, company 0, year 0, and branch 2. Each fault therefore has a single cause.
        Dim faltas = {Nothing, New Informacion_Sucursal With {.Id_Sucursal = 1, .Clave = "", .Empresa = 1, .Anio = 2026},
                      New Informacion_Sucursal With {.Id_Sucursal = 1, .Clave = "clave", .Empresa = 0, .Anio = 2026},
                      New Informacion_Sucursal With {.Id_Sucursal = 1, .Clave = "clave", .Empresa = 1, .Anio = 0},
                      New Informacion_Sucursal With {.Id_Sucursal = 2, .Clave = "clave", .Empresa = 1, .Anio = 2026}}
        For Each falta In faltas
            ' Both services are built here with sucursal set directly, not through Conffya() or
            ' Ellevex(). Recibir_Marcas shows that Ellevex rejects the same input before it reads
            ' anything.
            Assert.Equal(SoapException.ClientFaultCode, Assert.Throws(Of SoapException)(Sub() Call New ServicioWebConffya With {.sucursal = falta}.Validar_Sucursal()).Code)
            Assert.Equal(SoapException.ClientFaultCode, Assert.Throws(Of SoapException)(Sub() Call New ServicioWebEllevex With {.sucursal = falta}.Recibir_Marcas()).Code)
        Next
    End Sub

    <Fact>
    Public Sub Enviar_Archivo_ComprobacionesYTerceros_GrabanEnArchPolizas()
        Dim s = Conffya()
        ' The three methods take bytes and a bare file name and share one folder, as the three
        ' reads below show.
        s.Enviar_Archivo({1}, "a.xml")
        s.Enviar_Archivos_Comprobacion_Gastos({2}, "b.pdf")
        s.Enviar_Archivos_Documentos_Terceros({3}, "c.pdf")
        Assert.Equal({CByte(1)}, File.ReadAllBytes(Polizas & "a.xml"))
        Assert.Equal({CByte(2)}, File.ReadAllBytes(Polizas & "b.pdf"))
        Assert.Equal({CByte(3)}, File.ReadAllBytes(Polizas & "c.pdf"))
    End Sub

    <Fact>
    Public Sub Enviar_ArchivoEn_YSubirArchivo_GrabanEnLaCarpetaNombrada()
        Dim s = Conffya()
        s.Enviar_ArchivoEn({4}, "d.xml", "Facturas")
        ' SubirArchivo returns 1 when it writes and creates the nested folder named with a
        ' backslash, here Facturas/Marzo. It returns 0 for Nothing bytes and writes no file.
        Assert.Equal(1L, s.SubirArchivo({5}, "e.xml", "Facturas\Marzo"))
        Assert.Equal(0L, s.SubirArchivo(Nothing, "f.xml", "Facturas"))
        Assert.Equal({CByte(4)}, File.ReadAllBytes(Carpeta & "CONTABLE/001-2026/Facturas/d.xml"))
        Assert.Equal({CByte(5)}, File.ReadAllBytes(Carpeta & "CONTABLE/001-2026/Facturas/Marzo/e.xml"))
        Assert.False(File.Exists(Carpeta & "CONTABLE/001-2026/Facturas/f.xml"))
        ' After the key changes, SubirArchivo raises a client fault before it writes, so g.xml
        ' must not appear.
        Cabecera.Clave = "otra"
        Assert.Equal(SoapException.ClientFaultCode, Assert.Throws(Of SoapException)(Sub() s.SubirArchivo({6}, "g.xml", "Facturas")).Code)
        Assert.False(File.Exists(Carpeta & "CONTABLE/001-2026/Facturas/g.xml"))
    End Sub

    <Fact>
    Public Sub Recibir_Archivo_DevuelveElDeArchPolizas()
        ' The file is written with File.WriteAllBytes, not Enviar_Archivo, so the fact depends
        ' only on the path that Recibir_Archivo reads.
        File.WriteAllBytes(Polizas & "a.xml", {7, 8})
        Assert.Equal({CByte(7), CByte(8)}, Conffya().Recibir_Archivo("a.xml"))
    End Sub

    <Fact>
    Public Sub Recibir_ArchivoEn_YDescargarArchivo_DevuelvenElDeLaCarpetaNombrada()
        ' File.WriteAllBytes does not create folders, so Facturas must exist first.
        Directory.CreateDirectory(Carpeta & "CONTABLE/001-2026/Facturas")
        File.WriteAllBytes(Carpeta & "CONTABLE/001-2026/Facturas/d.xml", {9})
        Assert.Equal({CByte(9)}, Conffya().Recibir_ArchivoEn("d.xml", "Facturas"))
        Assert.Equal({CByte(9)}, Conffya().DescargarArchivo("d.xml", "Facturas"))
        Cabecera.Clave = "otra"
        Assert.Equal(SoapException.ClientFaultCode, Assert.Throws(Of SoapException)(Sub() Conffya().DescargarArchivo("d.xml", "Facturas")).Code)
    End Sub

    <Fact>
    Public Sub UnaRutaQueSaleDeLaCarpetaDeLaEmpresa_NiSeGrabaNiSeLee()
        Dim s = Conffya()
        ' Enviar_Archivo and Enviar_ArchivoEn raise nothing for a path that climbs out with "..".
        ' They simply write nothing outside the company folder, while SubirArchivo raises a client
        ' fault and the readers raise UnauthorizedAccessException.
        s.Enviar_Archivo({1}, "..\fuera.xml")
        s.Enviar_ArchivoEn({1}, "fuera.xml", "..")
        Assert.False(File.Exists(Carpeta & "CONTABLE/001-2026/fuera.xml"))
        Assert.False(File.Exists(Carpeta & "CONTABLE/fuera.xml"))
        Assert.Equal(SoapException.ClientFaultCode, Assert.Throws(Of SoapException)(Sub() s.SubirArchivo({1}, "fuera.xml", "..")).Code)
        Assert.Equal(SoapException.ClientFaultCode, Assert.Throws(Of SoapException)(Sub() s.SubirArchivo({1}, "..\..\fuera.xml", "Facturas")).Code)
        Assert.False(File.Exists(Carpeta & "CONTABLE/fuera.xml"))
        ' A real file sits just above the company folder, so the three readers fail on the path
        ' rule and not on a missing file.
        File.WriteAllBytes(Carpeta & "CONTABLE/ajeno.xml", {1})
        Assert.Throws(Of UnauthorizedAccessException)(Sub() s.Recibir_Archivo("..\..\ajeno.xml"))
        Assert.Throws(Of UnauthorizedAccessException)(Sub() s.Recibir_ArchivoEn("ajeno.xml", ".."))
        Assert.Throws(Of UnauthorizedAccessException)(Sub() s.DescargarArchivo("ajeno.xml", ".."))
    End Sub

    <Fact>
    Public Sub Enviar_DocumentosCFDI_GrabaPorSucursalYNombre_YNoCambiaLaValidacion()
        ' The first send returns 1. The second resends f1.xml with another validation and must
        ' leave the stored "ok 1" as it was, while it adds f2.xml.
        Assert.Equal(1L, Conffya().Enviar_DocumentosCFDI(Datos("SUCID,NOMBRE,VALIDACION,VALIDO", {Suc, "f1.xml", "ok", 1L})))
        Conffya().Enviar_DocumentosCFDI(Datos("SUCID,NOMBRE,VALIDACION,VALIDO", {Suc, "f1.xml", "otra", 0L}, {Suc, "f2.xml", "ok", 1L}))
        ' The table argument of Valores carries a WHERE clause, which limits the check to this
        ' branch's rows.
        Assert.Equal("f1.xml ok 1,f2.xml ok 1", Valores("NOMBRE || ' ' || VALIDACION || ' ' || VALIDO", "TBL_ARCHIVOSCFD WHERE SUCID = '" & Suc & "'"))
    End Sub

    <Fact>
    Public Sub Enviar_Origenes_Aplicaciones_GrabaGruposYOrigenes()
        ' An existing group with the same keys as the first group sent; the expected "O 1 Ventas"
        ' shows it is replaced and not duplicated.
        Sql("INSERT INTO tbl_CatGrOrigAplic VALUES ('O', '1', 'Antes')")
        Conffya().Enviar_Origenes_Aplicaciones(Datos("GR_ORIAPLI,ID_GRUPO,Descripcion", {"O", "1", "Ventas"}, {"A", "2", "Gastos"}),
                                               Datos("GR_ORIAPLI,ID_GRUPO,ID_ORIAPLI,Descripcion", {"O", "1", "A", "Caja"}, {"O", "1", "B", "Banco"}))
        Assert.Equal("A 2 Gastos,O 1 Ventas", Valores("GR_ORIAPLI || ' ' || ID_GRUPO || ' ' || Descripcion", "tbl_CatGrOrigAplic"))
        Assert.Equal("A Caja,B Banco", Valores("ID_ORIAPLI || ' ' || Descripcion", "tbl_CatOrigAplic"))
    End Sub

    <Fact>
    Public Sub UnFalloDentroDeLaTransaccion_DejaLasFilasComoEstaban()
        ' The detail table has a NoExiste column, which makes the call throw after the groups are
        ' sent. The assertions require the group change to be undone and no detail row to remain,
        ' so all writes share one transaction.
        Sql("INSERT INTO tbl_CatGrOrigAplic VALUES ('O', '1', 'Antes')")
        Assert.ThrowsAny(Of Exception)(Sub() Conffya().Enviar_Origenes_Aplicaciones(Datos("GR_ORIAPLI,ID_GRUPO,Descripcion", {"O", "1", "Despues"}, {"P", "2", "Nueva"}),
                                                                                    Datos("GR_ORIAPLI,ID_GRUPO,ID_ORIAPLI,NoExiste", {"O", "1", "A", "x"})))
        Assert.Equal("O Antes", Valores("GR_ORIAPLI || ' ' || Descripcion", "tbl_CatGrOrigAplic"))
        Assert.Equal("", Valores("ID_ORIAPLI", "tbl_CatOrigAplic"))
    End Sub

    <Fact>
    Public Sub Recibir_Origenes_Aplicaciones_DevuelveGruposYOrigenes()
        ' The details are inserted as Caja and then Banco, and the expected "Caja,Banco" keeps
        ' that order, so Columna does not sort.
        Sql("INSERT INTO tbl_CatGrOrigAplic VALUES ('O', '1', 'Ventas'); INSERT INTO tbl_CatOrigAplic VALUES ('O', '1', 'A', 'Caja'), ('O', '1', 'B', 'Banco')")
        ' Both outputs are ByRef and start as Nothing; the call fills them.
        Dim datos As Byte() = Nothing, detalle As Byte() = Nothing
        Conffya().Recibir_Origenes_Aplicaciones(datos, detalle)
        Assert.Equal("Ventas", Columna(datos, "Descripcion"))
        Assert.Equal("Caja,Banco", Columna(detalle, "Descripcion"))
    End Sub

    <Fact>
    Public Sub Recibir_Catalogos_DevuelvenLaTablaEntera_ONadaSiEstaVacia()
        Dim c = Conffya(), e = Ellevex()
        ' Each catalog table maps to the method that returns it. Every one of these tables takes
        ' the same two-value rows, so one loop checks all eight.
        Dim catalogos As New Dictionary(Of String, Func(Of Byte())) From {
            {"tblCatAgrupador", AddressOf c.Recibir_Agrupadores}, {"tblCatTiposPol", AddressOf c.Recibir_Tipos_Poliza},
            {"tbl_CatAsienCont", AddressOf e.Recibir_Claves_Movimientos}, {"tbl_NominaPD", AddressOf e.Recibir_Percepciones_Deducciones},
            {"tblCatMarcas", AddressOf e.Recibir_Marcas}, {"tblCatAtributos", AddressOf e.Recibir_Atributos},
            {"tblCatCuentas", AddressOf e.Recibir_Catalogo_Cuentas}, {"TBLSALDOS", AddressOf e.Recibir_Saldos_Cuentas}}
        For Each catalogo In catalogos
            ' A catalog with no rows gives Nothing, not an empty serialized table.
            Assert.Null(catalogo.Value.Invoke())
            Sql("INSERT INTO " & catalogo.Key & " VALUES ('K1', '7'), ('K2', '8')")
            Dim dt = Tabla(catalogo.Value.Invoke())
            Assert.Equal("K1 7,K2 8", String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1))))
        Next
    End Sub

    <Fact>
    Public Sub Recibir_Polizas_DevuelveLasAplicadasDeLaSucursalConSusPartidas()
        ' Polizas 1 and 2 belong to this branch, and 3 belongs to another branch. The expected
        ' result keeps only poliza 1, whose fifth value is 0, with its two parts, 10 and 20; the
        ' part for poliza 2 and the part for poliza 3 are left out.
        Sql("INSERT INTO tbl_Poliza VALUES ('" & Suc & "', 'D', 1, '2026-03-05 00:00:00', 0, 'x'), ('" & Suc & "', 'D', 2, '2026-03-06 00:00:00', 1, 'y'), ('001.002.000.000', 'D', 3, '2026-03-05 00:00:00', 0, 'z');" &
            "INSERT INTO TBLUNIPOLIZAS VALUES ('D', 1, '2026-03-05 00:00:00', 10), ('D', 1, '2026-03-05 00:00:00', 20), ('D', 2, '2026-03-06 00:00:00', 30), ('D', 3, '2026-03-05 00:00:00', 40)")
        Dim datos As Byte() = Nothing, detalle As Byte() = Nothing
        Conffya().Recibir_Polizas(datos, detalle)
        Dim poliza = Tabla(datos).Rows(0)
        ' DIAPOL, MESPOL and ANIOPOL are split from the stored date text, which gives day 5, month
        ' 3 and the year, and CpoNumero is the poliza number 1.
        Assert.Equal("5 3 2026 1", poliza("DIAPOL") & " " & poliza("MESPOL") & " " & poliza("ANIOPOL") & " " & poliza("CpoNumero"))
        Assert.Equal("10,20", Columna(detalle, "Importe"))
        Assert.Equal("5,5", Columna(detalle, "DIAPOL"))
    End Sub

    <Fact>
    Public Sub Enviar_Comprobacion_Gastos_Archivos_ReemplazaLosDeCadaDocumento()
        ' G1's old file must give way to the two files sent, G2 is new, and G3, which is not sent,
        ' must keep its file.
        Sql("INSERT INTO tbl_CompGastosArch VALUES ('" & Suc & "', 'G1', 'viejo.pdf'), ('" & Suc & "', 'G3', 'otro.pdf')")
        Conffya().Enviar_Comprobacion_Gastos_Archivos(Datos("SucId,NumDoc,Archivo", {Suc, "G1", "a.pdf"}, {Suc, "G1", "b.pdf"}, {Suc, "G2", "c.pdf"}))
        Assert.Equal("G1 a.pdf,G1 b.pdf,G2 c.pdf,G3 otro.pdf", Valores("NumDoc || ' ' || Archivo", "tbl_CompGastosArch"))
    End Sub

    <Fact>
    Public Sub Enviar_Documentos_Terceros_Archivos_ReemplazaLosDeCadaDocumento()
        ' The same replacement with numeric document numbers: 5's old file is replaced by a.pdf
        ' and b.pdf, 6 is new, and 7 is untouched.
        Sql("INSERT INTO tbl_DocTerDetArch VALUES ('" & Suc & "', 5, 'viejo.pdf'), ('" & Suc & "', 7, 'otro.pdf')")
        Conffya().Enviar_Documentos_Terceros_Archivos(Datos("SucId,NumDoc,Archivo", {Suc, 5L, "a.pdf"}, {Suc, 5L, "b.pdf"}, {Suc, 6L, "c.pdf"}))
        Assert.Equal("5 a.pdf,5 b.pdf,6 c.pdf,7 otro.pdf", Valores("NumDoc || ' ' || Archivo", "tbl_DocTerDetArch"))
    End Sub
End Class
