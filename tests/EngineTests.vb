Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Tablas.Exportacion
Imports PocketPC.Intersoft.Database.Tablas.Importacion
Imports PocketPC.Intersoft.Crypto.Licencia
Imports Temp = PocketPC.Intersoft.Database.Tablas.Temporales

<Collection("Global")>
Public Class EngineConfigTests
    Inherits EntornoTablas

    <Fact>
    Public Sub ContadorNuevoSeSiembraYAvanza()
        Dim strValor As String = Nothing, iValor As Integer
        ' A counter that does not exist yet is seeded, and its first read gives number 000001.
        Ok(CContadorData.GetValor(CContadorData.CodContador.c_CONTADOR_COBROS, strValor, iValor))
        Assert.Equal("007/000001", strValor)

        ' After storing 41, GetValor gives 42, so the read is the stored value plus one.
        Ok(CContadorData.SetValor(CContadorData.CodContador.c_CONTADOR_ALBARAN, 41))
        Dim t As New CContadorData, dr As CFileRow = Nothing
        t.AbrirFichero(True)
        ' The seeded counter table holds 15 rows.
        Assert.Equal(15, t.NumRegistros)
        t.GetRegistro(CContadorData.CodContador.c_CONTADOR_ALBARAN, dr)
        ' Column 3 supplies the prefix, padded to three characters, so "A" gives "00A/000042".
        dr(3) = "A"
        Ok(t.Modificar(dr))
        t.CerrarFichero()
        Ok(CContadorData.GetValor(CContadorData.CodContador.c_CONTADOR_ALBARAN, strValor, iValor))
        Assert.Equal(42, iValor)
        Assert.Equal("00A/000042", strValor)
    End Sub

    <Fact>
    Public Sub TablasDeConfiguracionSeSiembranYResponden()
        Dim dr As CFileRow = Nothing, strNombre As String = Nothing, bValorado As Boolean
        Ok(New CIVAData().BuscarPorCodigo("2", dr, True))
        ' Seeded tax code 2 has 7 in its c_IVA_IGIC column.
        Assert.Equal(7D, CDec(dr(CIVAData.CampoIndex.c_IVA_IGIC)))

        Ok(CTipoNotaData.NombreTipoNota("2", strNombre))
        Assert.Equal("Albaran", strNombre)
        ' An unknown note type gives an empty name and no error.
        Ok(CTipoNotaData.NombreTipoNota("7", strNombre))
        Assert.Equal("", strNombre)
        Dim cli As New TablaLibre(12)
        ' The result depends on the note type and the client row's last column. Type 1 with "D" is
        ' valued, and type 2 with "1" is not.
        Ok(CTipoNotaData.EsNotaValorada("1", cli.Fila("1", "", "", "", "", "", "", "", "", "", "", "D"), bValorado))
        Assert.True(bValorado)
        CTipoNotaData.EsNotaValorada("2", cli.Fila("1", "", "", "", "", "", "", "", "", "", "", "1"), bValorado)
        Assert.False(bValorado)

        Ok(New CTipoIncidenciasData().BuscarPorCodigo("03", dr, True))
        Assert.Equal("03", CStr(dr(0)))

        ' bHay starts True, so the False that follows shows HayInforme wrote it.
        Dim bHay As Boolean = True
        Ok(CDocImprimirData.HayInforme(CDocImprimirData.eTipoDocumento.c_Factura, bHay))
        Assert.False(bHay)
        ' Once a document is saved for invoices, HayInforme reports that one exists.
        Ok(CDocImprimirData.GrabarDocumento(CDocImprimirData.eTipoDocumento.c_Factura, "Factura", "PCL", "fac.rpt"))
        CDocImprimirData.HayInforme(CDocImprimirData.eTipoDocumento.c_Factura, bHay)
        Assert.True(bHay)
    End Sub

    <Fact>
    Public Sub EmpresaSeSiembraEnLaCarpetaDelPrograma()
        Dim strRuta As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EMP.CFG")
        ' EMP.CFG is deleted afterwards only when this test created it.
        Dim bExistia As Boolean = File.Exists(strRuta)
        Try
            Dim t As New CEmpresaData, dr As CFileRow = Nothing
            Ok(t.AbrirFichero(True))
            t.ObjetoBusquedaDicotomica.Valor = "01"
            ' The seeded company 01 is found by binary search: Empresa1, with 1 decimal.
            Ok(t.BusquedaDicotomica(t.ObjetoBusquedaDicotomica, dr))
            t.CerrarFichero()
            Assert.Equal("Empresa1", CStr(dr(CEmpresaData.CampoIndex.c_NOMBRE)).Trim)
            Assert.Equal(1, CInt(dr(CEmpresaData.CampoIndex.c_NUM_DECIMALES_1)))
        Finally
            If Not bExistia Then File.Delete(strRuta)
        End Try
    End Sub

    <Fact>
    Public Sub UsoSinAbrirOClaveAusenteNoLanzan()
        Dim t As New CIVAData, dr As CFileRow = Nothing
        ' Reading before AbrirFichero returns an error naming m_fileStream instead of throwing.
        Dim e As CErrorDesc = CType(t.LeerAleatorio(0, dr), CErrorDesc)
        Assert.True(CType(e, CErrorDesc).IsError)
        Assert.Contains("m_fileStream", e.ToString)
        Assert.True(CType(New CRutaData().BuscarExtremoDeRuta("1", dr), CErrorDesc).IsError)

        ' A missing code gives Nothing and no error.
        Ok(t.BuscarPorCodigo("9", dr, True))
        Assert.Null(dr)
        t.AbrirFichero(True)
        ' Reading one position past the last row gives Nothing without an error, and Filas in
        ' CierreTests depends on this to stop.
        Ok(t.LeerAleatorio(t.NumRegistros, dr))
        Assert.Null(dr)
        t.CerrarFichero()
    End Sub
End Class

<Collection("Global")>
Public Class EngineExportTests
    Inherits EntornoTablas

    <Fact>
    Public Sub SinEmpresaSeDevuelveElError()
        ' With no company loaded, both counters and incidences return an error.
        CEmpresaData.Empresa = Nothing
        Assert.True(CType(CContadorData.SetValor(CContadorData.CodContador.c_CONTADOR_GASTOS, 1), CErrorDesc).IsError)
        Assert.True(CIncidenciaData.GuardarIncidencia("1001", "02", "Cerrado").IsError)
    End Sub

    <Fact>
    Public Sub RegistrosDeExportacionSeAnaden()
        Dim drCobro As CFileRow = Nothing
        Ok(CGastoData.AgregarGasto(12.5D, "01", "Gasolina"))
        Ok(CGastoData.AgregarGasto(3D, "02", "Peaje"))
        Ok(CIncidenciaData.GuardarIncidencia("1001", "02", "Cerrado"))
        Ok(CCobroData.AgregarCobro("1001", "N1", "1", Date.Today, "R1", 20D, "1", drCobro))
        Dim cli As New TablaLibre(12)
        Ok(CActividadData.AgregarActividad(CActividadData.eTipoActividad.c_Cobro, cli.Fila("1001"), "N1", "1", 20D, "1", "", CActividadData.eStatus.c_VentaNormal))

        Dim g As New CGastoData, dr As CFileRow = Nothing
        g.AbrirFichero(True)
        Assert.Equal(2, g.NumRegistros)
        ' Gastos keep the order they were added, so position 1 is the second one, Peaje.
        g.LeerAleatorio(1, dr)
        Assert.Equal("Peaje", CStr(dr(CGastoData.CampoIndex.c_OBSERVACIONES)).Trim)
        Assert.Equal(3D, CDec(dr(CGastoData.CampoIndex.c_IMPORTE)))
        g.CerrarFichero()
        ' Each kind writes a single file in the sales folder with its own prefix, so both gastos
        ' share one GAS file.
        For Each n As String In New String() {"GAS", "INC", "COB", "ACT"}
            Assert.Single(Directory.GetFiles(Raiz & "Venta", n & "*"))
        Next
    End Sub

    <Fact>
    Public Sub LineasDeUnaNotaSeEncuentran()
        Dim t As New CNotaLineaData, dr As CFileRow = Nothing, drs As CFileRows = Nothing
        t.AbrirFichero(True)
        ' The keys are note, type and article. Searching N1 with type 1 must return A and C, in
        ' the order written, and skip N1 type 2 and N2.
        For Each clave As String() In New String()() {New String() {"N1", "1", "A"}, New String() {"N1", "1", "C"}, New String() {"N1", "2", "D"}, New String() {"N2", "1", "B"}}
            t.CrearFileRow(dr)
            dr(CNotaLineaData.CampoIndex.c_NUM_NOTA) = clave(0)
            dr(CNotaLineaData.CampoIndex.c_COD_TIPO_NOTA) = clave(1)
            dr(CNotaLineaData.CampoIndex.c_COD_ARTICULO) = clave(2)
            t.AgregarAlFinal(dr)
        Next
        t.CerrarFichero()
        Ok(t.BuscarPorNumNotaCodTipoNota("N1", "1", drs, True))
        Assert.Equal(2, drs.Count)
        Assert.Equal("C", CStr(drs.Item(1)(CNotaLineaData.CampoIndex.c_COD_ARTICULO)).Trim)
    End Sub

    <Fact>
    Public Sub ExportacionCifradaSeLeeYReabre()
        ' Encryption is a global switch, so Finally turns it off again for the other tests.
        CGlobalData.EncriptarExportacion = True
        Try
            Ok(CGastoData.AgregarGasto(12.5D, "01", "Gasolina"))
            Ok(CGastoData.AgregarGasto(3D, "02", "Peaje"))
            Dim g As New CGastoData, dr As CFileRow = Nothing
            g.AbrirFichero(True)
            Assert.Equal(2, g.NumRegistros)
            g.LeerAleatorio(0, dr)
            Assert.Equal("Gasolina", CStr(dr(CGastoData.CampoIndex.c_OBSERVACIONES)).Trim)
            g.LeerAleatorio(1, dr)
            Assert.Equal(3D, CDec(dr(CGastoData.CampoIndex.c_IMPORTE)))
            g.CerrarFichero()
            Dim lineas As String() = File.ReadAllLines(g.Ruta)
            ' Two rows take three lines, and the first line is digits only. The plain text Peaje
            ' must not appear in the file.
            Assert.Equal(3, lineas.Length)
            Assert.Matches("^[0-9]+\s*$", lineas(0))
            Assert.DoesNotContain("Peaje", File.ReadAllText(g.Ruta))

            g.AbrirFichero(True)
            g.LeerAleatorio(0, dr)
            ' The first row is deleted and a row with key "000" is inserted in order. After
            ' reopening there are still two rows, Primero first and then Peaje, so the encrypted
            ' file is rewritten and read back.
            Ok(g.Borrar(dr))
            g.CrearFileRow(dr)
            dr(CGastoData.CampoIndex.c_NUM_GASTO) = "000"
            dr(CGastoData.CampoIndex.c_OBSERVACIONES) = "Primero"
            Dim b As New Busqueda.CBusquedaCampo(g(CGastoData.CampoIndex.c_NUM_GASTO))
            b.Valor = "000"
            Ok(g.InsertarOrdenado(dr, b))
            g.CerrarFichero()
            g.AbrirFichero(True)
            Assert.Equal(2, g.NumRegistros)
            g.LeerAleatorio(0, dr)
            Assert.Equal("Primero", CStr(dr(CGastoData.CampoIndex.c_OBSERVACIONES)).Trim)
            g.LeerAleatorio(1, dr)
            Assert.Equal("Peaje", CStr(dr(CGastoData.CampoIndex.c_OBSERVACIONES)).Trim)
            g.CerrarFichero()
        Finally
            CGlobalData.EncriptarExportacion = False
        End Try
    End Sub
End Class

<Collection("Global")>
Public Class EngineImportTests
    Inherits EntornoTablas

    <Fact>
    Public Sub ArticulosPorCodigoFamiliaYModeloConIndicesAlDia()
        Dim a As New CArticuloData(True, 2), dr As CFileRow = Nothing, drs As CFileRows = Nothing
        Importar("ART01.DAT", 169, New Object() {15, "AB1", 23, "F1", 25, "Uno"}, New Object() {15, "AB2", 23, "F2", 25, "Dos"}, New Object() {15, "CD1", 23, "F1", 25, "Tres"})
        ' The data file's write time is pushed forward before the table is created again. The
        ' searches below must still find the three imported rows.
        File.SetLastWriteTime(Raiz & "Datos/ART01.DAT", Date.Now.AddMinutes(10))
        a = New CArticuloData(True, 2)
        Ok(a.BuscarPorCodigo("AB2", dr, True))
        Assert.Equal("Dos", CStr(dr(CArticuloData.CampoIndex.c_NOMBRE)).Trim)
        ' Family F1 has AB1 and CD1, and the second of them is Tres.
        Ok(a.BuscarPorFamilias("F1", drs, True))
        Assert.Equal(2, drs.Count)
        Assert.Equal("Tres", CStr(drs.Item(1)(2)).Trim)
        Ok(a.BuscarPorCodigo("99", dr, True))
        Assert.Null(dr)

        Ok(a.AbrirFichero(True, FileMode.Append))
        Dim idx As CRangeIndex = CType(a.Index(2), CRangeIndex)
        ' The range index searched with the prefix "AB" starts at AB1 and counts two rows.
        idx.ObjetoBusquedaDicotomica.Valor = "AB"
        Ok(idx.BuscarPrimero(idx.ObjetoBusquedaDicotomica, dr))
        Assert.Equal("AB1", CStr(dr(0)).Trim)
        Assert.Equal(2, idx.NumeroRegistros(idx.ObjetoBusquedaDicotomica))
        a.BuscarPorCodigo("AB2", dr)
        ' Moving AB2 into F1 through Modificar updates the family index, so F1 then has 3 rows and
        ' F2 has none.
        dr(CArticuloData.CampoIndex.c_COD_FAMILIA) = "F1"
        Ok(a.Modificar(dr))
        Ok(a.BuscarPorFamilias("F1", drs))
        Assert.Equal(3, drs.Count)
        Ok(a.BuscarPorFamilias("F2", drs))
        Assert.Equal(0, drs.Count)
        a.CerrarFichero()

        Dim fam As COrderedIndex = CType(a.Index(1), COrderedIndex)
        ' The family index, opened on its own after the table is closed, still puts AB1 first for
        ' F1.
        Ok(fam.AbrirFichero())
        fam.ObjetoBusquedaDicotomica.Valor = "F1"
        dr = Nothing
        Ok(fam.BuscarPrimero(fam.ObjetoBusquedaDicotomica, dr))
        fam.CerrarFichero()
        Assert.Equal("AB1", CStr(dr(0)).Trim)
    End Sub

    <Fact>
    Public Sub ClientesSeAnadenYSeBuscan()
        Dim c As New CClienteData, dr As CFileRow = Nothing
        Ok(c.Inicializado())
        c.AbrirFichero(True)
        c.CrearFileRow(dr)
        dr(CClienteData.CampoIndex.c_CODIGO) = "1005"
        dr(CClienteData.CampoIndex.c_NOMBRE_COMERCIAL) = "Cambiado"
        ' After adding 1005 the table holds 10 rows, and 1005 is later read back with its new
        ' name.
        Ok(c.AnadirCliente(dr))
        Assert.Equal(10, c.NumRegistros)
        c.CrearFileRow(dr)
        dr(CClienteData.CampoIndex.c_CODIGO) = "999"
        c.AnadirCliente(dr)
        c.CerrarFichero()
        Ok(c.BuscarPorCodigo("1005", dr, True))
        Assert.Equal("Cambiado", CStr(dr(CClienteData.CampoIndex.c_NOMBRE_COMERCIAL)).Trim)
        c.BuscarPorCodigo("999", dr, True)
        ' Client 999 ends up at position 0, ahead of 1005.
        Assert.Equal(0, dr.Posicion)
    End Sub

    <Fact>
    Public Sub OfertasPreciosYRutas()
        Importar("OFE01.DAT", 126, New Object() {0, "1", 10, "5", 28, "7", 85, "2020/01/01", 95, "2020/12/31"},
                 New Object() {0, "1", 10, "5", 28, "7", 85, "2021/01/01", 95, "2021/12/31"},
                 New Object() {0, "1", 10, "5", 28, "8", 85, "2021/01/01", 95, "2021/12/31"})
        Dim drs As CFileRows = Nothing, dr As CFileRow = Nothing
        Dim o As New COfertaData
        o.AbrirFichero(True)
        ' Two offers share the key 1/5/7 in different years. On 6/1/2021 only the 2021 offer
        ' applies.
        Ok(o.BuscarPorCodigo(1, "5", "7", #6/1/2021#, drs))
        Assert.Equal(1, drs.Count)
        Assert.Equal(#1/1/2021#, CDate(drs.Item(0)(COfertaData.CampoIndex.c_FECHA_INICIO)))
        ' True starts at the first match and False moves on. The second 1/5/7 row is at position
        ' 1, and the next call finds nothing.
        o.BuscarPorCodigo(1, "5", "7", dr, True)
        o.BuscarPorCodigo(1, "5", "7", dr, False)
        Assert.Equal(1, dr.Posicion)
        o.BuscarPorCodigo(1, "5", "7", dr, False)
        Assert.Null(dr)
        o.CerrarFichero()

        Importar("PRE01.DAT", 53, New Object() {0, "1", 10, "5", 28, "7", 31, "1.5"})
        Dim p As New CPrecioEspecialData
        p.AbrirFichero(True)
        Ok(p.BuscarPorCodigo(1, "5", "7", dr))
        Assert.Equal(1.5D, CDec(dr(3)))
        p.CerrarFichero()

        Importar("COD01.DAT", 36, New Object() {17, "A", 35, "1"}, New Object() {17, "B", 35, "2"})
        Dim c As New CCod2ArticuloData
        c.AbrirFichero(True)
        Ok(c.BuscarPorCodigo("A", dr))
        ' Both alternative codes are found, and B maps to 2.
        Ok(c.BuscarPorCodigo("B", dr))
        Assert.Equal("2", CStr(dr(1)).Trim)
        c.CerrarFichero()

        Importar("RUT01.DAT", 14, New Object() {2, "1", 3, "A", 13, "3"}, New Object() {2, "1", 3, "B", 13, "1"}, New Object() {2, "1", 3, "C", 13, "2"}, New Object() {2, "2", 3, "A", 13, "4"})
        Dim r As New CRutaData
        r.AbrirFichero(True)
        ' Route 1 has rows A, B and C carrying 3, 1 and 2. By default the first row, with 3, is
        ' returned; with False the last row, with 2, is returned. Route 2's row is ignored.
        Ok(r.BuscarExtremoDeRuta("1", dr))
        Assert.Equal("3", CStr(dr(2)).Trim)
        r.BuscarExtremoDeRuta("1", dr, False)
        Assert.Equal("2", CStr(dr(2)).Trim)
        r.CerrarFichero()
    End Sub

    <Fact>
    Public Sub FicherosIgualesEnOtraCultura()
        Dim hilo As System.Threading.Thread = System.Threading.Thread.CurrentThread
        Dim cultura As System.Globalization.CultureInfo = hilo.CurrentCulture, idioma As System.Globalization.CultureInfo = hilo.CurrentUICulture
        Dim dr As CFileRow = Nothing, drs As CFileRows = Nothing
        Try
            ' German numbers and dates with an English interface, then all Thai (Buddhist calendar)
            hilo.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
            hilo.CurrentUICulture = New System.Globalization.CultureInfo("en-US")
            Ok(CGastoData.AgregarGasto(12.5D, "01", "Gasolina"))
            Dim g As New CGastoData
            g.AbrirFichero(True)
            Ok(g.LeerAleatorio(0, dr))
            g.CerrarFichero()
            Assert.Equal(12.5D, CDec(dr(CGastoData.CampoIndex.c_IMPORTE)))
            Assert.Contains("    12.5", File.ReadAllText(g.Ruta))

            Importar("PRE01.DAT", 53, New Object() {0, "1", 10, "5", 28, "7", 31, "1.5"})
            Dim p As New CPrecioEspecialData
            p.AbrirFichero(True)
            Ok(p.BuscarPorCodigo(1, "5", "7", dr))
            p.CerrarFichero()
            Assert.Equal(1.5D, CDec(dr(3)))
            hilo.CurrentCulture = New System.Globalization.CultureInfo("th-TH")
            hilo.CurrentUICulture = hilo.CurrentCulture
            Importar("PEN01.DAT", 57, New Object() {9, "1", 10, "2021/05/02", 20, "N1"})
            Ok(New CPendienteCobroData().BuscarPorCodigo("1", drs, True))
            Assert.Equal(#5/2/2021#, CDate(drs.Item(0)(1)))
        Finally
            ' The thread's cultures are restored even when an assertion fails.
            hilo.CurrentCulture = cultura
            hilo.CurrentUICulture = idioma
        End Try
    End Sub

    <Fact>
    Public Sub MensajesHistoricoPendientesYPedidosPorCliente()
        ' Only the texts flagged 1 are kept, Hola and Adios, each followed by a line break. An
        ' unknown message code gives an empty string.
        Importar("MEN01.DAT", 376, New Object() {9, "1", 10, "1", 11, "Hola", 71, "0", 72, "Oculto", 132, "1", 133, "Adios", 193, "0", 254, "0", 315, "0"})
        Dim m As New CMensajeData, strMensaje As String = Nothing
        m.AbrirFichero(True)
        Ok(m.BuscarMensaje("1", strMensaje))
        Assert.Equal("Hola" & vbCrLf & "Adios" & vbCrLf, strMensaje)
        m.BuscarMensaje("2", strMensaje)
        Assert.Equal("", strMensaje)
        m.CerrarFichero()

        Dim drs As CFileRows = Nothing
        Importar("HIC01.DAT", 114, New Object() {9, "1", 10, "N1", 20, "1", 21, "2021/01/02"}, New Object() {9, "1", 10, "N2", 20, "1", 21, "2021/01/03"}, New Object() {9, "2", 10, "N3", 20, "1", 21, "2021/01/04"})
        ' Client 1 has two history headers. N3 belongs to client 2.
        Ok(New CHistoricoCabeceraData().BuscarPorCodigoCliente("1", drs, True))
        Assert.Equal(2, drs.Count)

        Importar("PEN01.DAT", 57, New Object() {9, "1", 10, "2021/01/02", 20, "N1"}, New Object() {9, "3", 10, "2021/01/02", 20, "N2"})
        Ok(New CPendienteCobroData().BuscarPorCodigo("3", drs, True))
        ' The pending collection for client 3 is note N2.
        Assert.Equal("N2", CStr(drs.Item(0)(2)).Trim)

        Importar("PEC01.DAT", 155, New Object() {9, "1", 19, "7", 20, "1", 84, "2021/01/02"}, New Object() {9, "1", 19, "8", 20, "1", 84, "2021/01/02"})
        ' Both order headers belong to client 1.
        Ok(New CPedidoCabeceraData().BuscarPorCodigoCliente("1", drs, True))
        Assert.Equal(2, drs.Count)
    End Sub
End Class

<Collection("Global")>
Public Class EngineTemporalTests
    Inherits EntornoTablas

    <Fact>
    Public Sub LineasTemporalesDeUnaNota()
        Dim t As New Temp.CNotaLineaData(15), dr As CFileRow = Nothing
        ' The temporary lines file carries the note number, 15, at the end of its name.
        Assert.EndsWith("15.", Path.GetFileNameWithoutExtension(t.Ruta) & ".")
        t.AbrirFichero(True)
        For i As Integer = 1 To 2
            t.CrearFileRow(dr)
            dr(0) = 15
            dr(1) = "A" & i
            ' The second row gets 1.25 * 2 = 2.5.
            dr(3) = 1.25D * i
            ' The line type is stored as text in column 12 and converted back with
            ' StringToTipoLinea.
            dr(12) = Temp.CNotaLineaData.TipoLineaToString(Temp.CNotaLineaData.eNotaLineaTipo.eNLT_Caducado)
            Ok(t.AgregarAlFinal(dr))
        Next
        t.CerrarFichero()
        t.AbrirFichero(True)
        Assert.Equal(2, t.NumRegistros)
        t.LeerAleatorio(1, dr)
        Assert.Equal(15, CInt(dr(0)))
        Assert.Equal("A2", CStr(dr(1)).Trim)
        Assert.Equal(2.5D, CDec(dr(3)))
        Dim tipo = Temp.CNotaLineaData.StringToTipoLinea(CStr(dr(12)))
        Assert.Equal(Temp.CNotaLineaData.eNotaLineaTipo.eNLT_Caducado, tipo)
        ' A Caducado line counts as a return, and an Envases line does not.
        Assert.True(Temp.CNotaLineaData.EsDevolucion(tipo))
        Assert.False(Temp.CNotaLineaData.EsDevolucion(Temp.CNotaLineaData.eNotaLineaTipo.eNLT_Envases))
        t.CerrarFichero()
    End Sub
End Class
