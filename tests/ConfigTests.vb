Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Tablas.Importacion
Imports PocketPC.Intersoft.Database.Tablas.Temporales
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Preventa.FTP

' Each test loads company 01 (agent 7) whose data root is a fresh temporary folder, with its own CONFIG folder.
<Collection("Global")>
Public Class ConfigTests
    Inherits EntornoTablas

    Public Sub New()
        ' Each test gets its own CONFIG folder under the root, and the company's config path
        ' column points to it, so c_DIR_CONFIG resolves there.
        Directory.CreateDirectory(Raiz & "Cfg")
        CEmpresaData.Empresa(CEmpresaData.CampoIndex.c_DATOS_PATH_CONFIG) = Raiz & "Cfg\"
    End Sub

    ' Writes rows (arrays of column values) at the end of a table.
    Private Shared Sub Escribir(ByVal t As CFileTable, ByVal ParamArray filas()() As Object)
        Dim dr As CFileRow
        ' OpenOrCreate starts the table if it is missing. Each row is created empty, filled column
        ' by column from the array, and appended; columns beyond the array keep their created
        ' values.
        Assert.False(CType(t.AbrirFichero(True, FileMode.OpenOrCreate), CErrorDesc).IsError)
        For Each fila As Object() In filas
            t.CrearFileRow(dr)
            For i As Integer = 0 To fila.Length - 1
                dr(i) = fila(i)
            Next
            Assert.False(CType(t.AgregarAlFinal(dr), CErrorDesc).IsError)
        Next
        t.Dispose()
    End Sub

    <Fact>
    Public Sub CarpetasYNombresDeEmpresaYAgente()
        Dim b As Boolean
        ' A folder with its own column uses it; one with a blank column, or none, hangs from the root.
        Assert.Equal(Raiz & "Cfg\", CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_CONFIG))
        ' Folders with no column of their own hang from the root, like Datos and VentaBackup.
        Assert.Equal(Raiz & "Datos\", CTablasImportacion.Dir)
        Assert.Equal(Raiz & "VentaBackup\", CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VentaBackup))
        ' The article file name is ART followed by the company code, 01.
        Assert.Equal("ART01", CArticuloData.NombreFichero)

        Dim s As String = "NOC01.DES"
        ' The agent code, 7, goes in padded to three digits before the extension: NOC01.DES
        ' becomes NOC01007.DES.
        CAgenteData.AddCodigoToFileName(s)
        Assert.Equal("NOC01007.DES", s)
        ' Each case gives a name, the expected company flag and the expected agent flag. NOC02007
        ' has the right agent but the wrong company; NOC01008 has the right company but the wrong
        ' agent.
        For Each caso As Object() In New Object()() {New Object() {"NOC01007.DES", True, True}, _
                                                    New Object() {"NOC02007.DES", False, True}, _
                                                    New Object() {"NOC01008.DES", True, False}}
            CConfigDir.EsFicheroDeEmpresa(CStr(caso(0)), b)
            Assert.Equal(caso(1), b)
            CAgenteData.EsFicheroDeAgente(CStr(caso(0)), b)
            Assert.Equal(caso(2), b)
        Next
    End Sub

    <Fact>
    Public Sub ProcesarCargaSumaYReponeElStock()
        Dim dr As CFileRow
        ' Article 100 is only in the article file, so its stock row must take the family F1 from
        ' there.
        Escribir(New CArticuloData, New Object() {"100", "F1", "Camisa"})
        Using t As New CStockData
            t.AbrirFichero(True, FileMode.OpenOrCreate)
            t.CrearFileRow(dr)
            ' Stock row 200 starts with 9 in column 2 and 7 in column 5.
            dr(0) = "200" : dr(2) = 9D : dr(5) = 7D
            t.ObjetoBusquedaDicotomica.Valor = "200"
            Assert.False(CType(t.InsertarOrdenado(dr, t.ObjetoBusquedaDicotomica), CErrorDesc).IsError)
        End Using
        Escribir(New CCargaData, New Object() {"100", "A", 4D, 1D, 0D}, _
                                 New Object() {"200", "E", 2D, 0D, 0D}, _
                                 New Object() {"200", "A", 3D, 0D, 0D}, _
                                 New Object() {"300", "A", 6D, 0D, 0D})

        ' After processing, the load file CAR01.DAT must be gone.
        Assert.False(Comunicacion.ProcesarCarga(Nothing).IsError)

        Assert.False(File.Exists(Raiz & "Datos/CAR01.DAT"))
        Using t As New CStockData
            t.BuscarPorCodigo("100", dr, True)
            Assert.Equal("100", CStr(dr(0)).Trim)
            Assert.Equal("F1", CStr(dr(1)).Trim)
            ' The load row 100 with quantities 4 and 1 fills columns 5 and 6, and the other
            ' columns stay 0.
            Assert.Equal(New Decimal() {0D, 0D, 0D, 4D, 1D, 0D}, New Decimal() {dr(2), dr(3), dr(4), dr(5), dr(6), dr(7)})
            t.BuscarPorCodigo("200", dr, True)
            ' Row 200 gets 5 in column 5, which is 2 + 3 from its two load rows rather than 7 + 5.
            ' Column 2 drops from 9 to 0.
            Assert.Equal(New Decimal() {0D, 5D}, New Decimal() {dr(2), dr(5)})
            ' An article in neither the stock nor the article file keeps its code, so it is found.
            t.BuscarPorCodigo("300", dr, True)
            Assert.NotNull(dr)
            Assert.Equal(6D, CDec(dr(5)))
        End Using
    End Sub

    <Fact>
    Public Sub TallasColoresBuscaElArticuloYCargaSusSeries()
        Dim drPrimero, drBuscado As CFileRow
        Dim n As Integer
        Dim troceo() As String

        ' Without the switches file sizes and colours are off.
        Assert.False(CType(CTallasColores.CargarTallasColores(), CErrorDesc).IsError)
        ' With no switches rows, loading returns no error and the shared instance stays Nothing.
        Assert.Null(CTallasColores.GlobalTallasColores)

        Escribir(New CDatosConfigData, New Object() {"S", "S", "N", "N"})
        ' Each segment row gives a name, a start and a length. The model is characters 0 to 9, the
        ' colour 10 to 13 and the size 14 to 17, which splits CAMISA000000010020 into CAMISA0000,
        ' 0001 and 0020.
        Escribir(New CTallaColorData, New Object() {"Modelo", 0, 10, ""}, _
                                      New Object() {"Color", 10, 4, "0000"}, _
                                      New Object() {"Talla", 14, 4, "0000"})
        Escribir(New CTallaColorSerieData(CTallaColorSerieData.eSerie.eSerie1), _
                 New Object() {"0001", "Rojo"}, New Object() {"0002", "Azul"})
        Escribir(New CTallaColorSerieData(CTallaColorSerieData.eSerie.eSerie2), New Object() {"0010", "S"})
        ' Model CAMISA0000 has three articles (colour 0001 in sizes 0010 and 0020, colour 0002 in
        ' size 0010). PANTALON00 has one.
        Escribir(New CArticuloData, New Object() {"CAMISA000000010010", "", "", 10D}, _
                                    New Object() {"CAMISA000000010020", "", "", 12.5D}, _
                                    New Object() {"CAMISA000000020010", "", "", 10D}, _
                                    New Object() {"PANTALON0000010010", "", "", 30D})

        Assert.False(CType(CTallasColores.CargarTallasColores(), CErrorDesc).IsError)
        Dim tc As CTallasColores = CTallasColores.GlobalTallasColores
        Assert.False(CType(tc.BuscarArticulo("CAMISA000000010020", drPrimero, drBuscado, n, troceo), CErrorDesc).IsError)
        Assert.Equal("CAMISA000000010010", CStr(drPrimero(0)).Trim)
        Assert.Equal("CAMISA000000010020", CStr(drBuscado(0)).Trim)
        ' drPrimero is the model's first article, and n counts the model's three articles.
        Assert.Equal(3, n)
        Assert.Equal(New String() {"CAMISA0000", "0001", "0020"}, troceo.Take(3).ToArray)

        Assert.False(tc.CargarSeries("CAMISA000000010020", drPrimero, drBuscado, n).IsError)
        ' Series 1 has its descriptions switched on, series 2 off (raw codes); series 2 carries the price.
        Assert.Equal("Color", tc.Serie1.Descripcion)
        Assert.Equal(New String() {"Rojo", "Azul"}, tc.Serie1.Cast(Of SerieItem).Select(Function(x) x.Nombre.Trim).ToArray)
        ' Series 2 lists one raw size code per article, 0010, 0020 and 0010. The price 12.5
        ' belongs to CAMISA000000010020.
        Assert.Equal(New String() {"0010", "0020", "0010"}, tc.Serie2.Cast(Of SerieItem).Select(Function(x) x.Nombre.Trim).ToArray)
        Assert.Equal(12.5D, tc.Serie2.Item("0020", "0001").Precio)
        ' The same model again keeps the lists.
        Assert.False(tc.CargarSeries("CAMISA000000020010", drPrimero, Nothing, n).IsError)
        ' Loading CAMISA000000020010 reuses the model's lists, so series 1 still has its two
        ' colours.
        Assert.Equal(2, tc.Serie1.Count)

        ' A failure returns an error: a missing first row, or a series file another holds open;
        ' the model is read again once the file is free.
        Assert.True(tc.CargarSeries("CAMISA000000010010", Nothing, Nothing, n).IsError)
        Assert.False(CType(tc.BuscarArticulo("PANTALON0000010010", drPrimero, drBuscado, n, troceo), CErrorDesc).IsError)
        ' While this series file is held open, CargarSeries fails. Once Using closes it, the call
        ' succeeds and lists PANTALON00's single colour.
        Using abierto As New CTallaColorSerieData(CTallaColorSerieData.eSerie.eSerie3)
            abierto.AbrirFichero(True, FileMode.OpenOrCreate)
            Assert.True(tc.CargarSeries("PANTALON0000010010", drPrimero, Nothing, n).IsError)
        End Using
        Assert.False(tc.CargarSeries("PANTALON0000010010", drPrimero, Nothing, n).IsError)
        Assert.Equal(1, tc.Serie1.Count)
        ' GlobalTallasColores is shared, so it is released at the end of the test.
        CTallasColores.LiberarTallasColores()
    End Sub

    <Fact>
    Public Sub TallasColoresOtroModeloEmpiezaSusListas()
        Dim drPrimero, drBuscado As CFileRow
        Dim n As Integer
        Dim troceo() As String
        Escribir(New CDatosConfigData, New Object() {"S", "S", "N", "N"})
        ' Here there are four segments: model 0 to 5, colour 6 to 9, size 10 to 13 and length 14
        ' to 17. So FALDAS000200100100 splits into FALDAS, 0002, 0010 and 0100.
        Escribir(New CTallaColorData, New Object() {"Modelo", 0, 6, ""}, New Object() {"Color", 6, 4, "0000"}, _
                                      New Object() {"Talla", 10, 4, "0000"}, New Object() {"Largo", 14, 4, "0000"})
        Escribir(New CArticuloData, New Object() {"CAMISA000100100100", "", "", 10D}, New Object() {"CAMISA000200200100", "", "", 10D}, _
                                    New Object() {"FALDAS000200100100", "", "", 20D}, New Object() {"FALDAS000200100200", "", "", 20D})
        Assert.False(CType(CTallasColores.CargarTallasColores(), CErrorDesc).IsError)
        Dim tc As CTallasColores = CTallasColores.GlobalTallasColores
        ' The first model, CAMISA, is loaded before FALDAS, so the second call has to start its
        ' lists again. CAMISA's colours 0001 and 0002 had sizes 0010 and 0020, which differ.
        For Each codigo As String In New String() {"CAMISA000100100100", "FALDAS000200100100"}
            Assert.False(CType(tc.BuscarArticulo(codigo, drPrimero, drBuscado, n, troceo), CErrorDesc).IsError)
            Assert.False(tc.CargarSeries(codigo, drPrimero, drBuscado, n).IsError)
        Next
        ' The second model's one size (colour 0002, two lengths) is listed once, and its colours
        ' have the same sizes although the first model's did not.
        Assert.Equal(New String() {"0010"}, tc.Serie2.Cast(Of SerieItem).Select(Function(x) x.Codigo).ToArray)
        Assert.True(tc.Serie2.SeriesIguales)
        CTallasColores.LiberarTallasColores()
    End Sub

    <Fact>
    Public Sub ListasDeFicherosATransferir()
        Dim lista As CTXFiles
        Dim srv As CFileRow
        For Each s As String In New String() {"Venta/NOC01.DES", "Venta/NOC02.DES", "Firma/FIR01.BMP", "Temp/STK01.TMP", _
                                              "VentaBackup/NOC01.DES", "VentaBackup/NOC02.DES"}
            File.WriteAllText(Raiz & s, "x")
        Next
        ' The server table only supplies an empty row of the right shape. Column 0 holds the
        ' server code that the transfer rows are matched against.
        Using t As New CServidorFTPData
            t.CrearFileRow(srv)
        End Using
        srv(0) = "001"

        ' Mode T: this company's sales, signatures and the stock, remote names with the agent code.
        Assert.False(CType(Comunicacion.LlenarListaConFicherosTransferencia(lista, True, srv, eTXDirection.e_Exportacion), CErrorDesc).IsError)
        Assert.Equal(New String() {"NOC01007.DES", "FIR01007.BMP", "STK01007.DES"}, _
                     lista.Cast(Of CTXFile).Select(Function(f) f.FileNameDestino).ToArray)
        Assert.Equal("STK01.TMP", lista.Item(2).FileNameOrigen)

        ' Mode C: the files configured for this server and direction.
        Escribir(New CFileTransferData, New Object() {"001", "I", "ART01.DAT", "ART01.DAT", Raiz & "Datos\"}, _
                                        New Object() {"001", "I", "ART02.DAT", "ART02.DAT", Raiz & "Datos\"}, _
                                        New Object() {"002", "I", "CLI01.DAT", "CLI01.DAT", Raiz & "Datos\"}, _
                                        New Object() {"001", "E", "*.DES", "", Raiz & "Venta\"})
        Assert.False(CType(Comunicacion.LlenarListaConFicherosTransferencia(lista, False, srv, eTXDirection.e_Sincronizacion), CErrorDesc).IsError)
        Assert.Equal(New String() {"ART01007.DAT|ART01.DAT", "NOC01.DES|NOC01007.DES"}, _
                     lista.Cast(Of CTXFile).Select(Function(f) f.FileNameOrigen & "|" & f.FileNameDestino).ToArray)

        ' Backup: every sales file of the backup folder, whatever its company.
        Assert.False(CType(Comunicacion.LlenarListaConFicherosBackup(lista, srv), CErrorDesc).IsError)
        Assert.Equal(2, lista.Count)
    End Sub

    <Fact>
    Public Sub TextoTraducidoONoTraducido()
        Escribir(New CIdiomaData, New Object() {"Cobros", "Collections"})
        ' A text found in the language table comes back translated, and a text not found comes
        ' back unchanged.
        Assert.Equal("Collections", CIdiomaData.TRANS("Cobros"))
        Assert.Equal("Gastos", CIdiomaData.TRANS("Gastos"))
    End Sub

End Class
