Imports System.Windows.Forms
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Tablas.Temporales
Imports PocketPC.Intersoft.Preventa.Config

<Collection("Global")>
Public Class CierreTests
    ''' <summary>
    ''' Callers append file names straight onto the result, so this relies on GetDirectorio
    ''' returning the folder with its trailing separator, as ConfigTests expects for the CONFIG
    ''' folder.
    ''' </summary>
    Private Shared Function Dir(ByVal cod As CConfigDir.eCodDir) As String
        Return CConfigDir.GetDirectorio(cod)
    End Function

    ''' <summary>
    ''' Sales of companies 01 and 02, an older backup, a report, signatures and two stock rows:
    ''' A1 (10 + 5 loaded - 3 sold, 1 in every further column) and B2 (2 - 2 sold).
    ''' </summary>
    Private Shared Sub Escribir()
        ' Sales of companies 01 and 02 go in the sales folder. The backup already holds an older
        ' VEN01.DES with the text "vieja", so the keep test can check that the new "nueva" content
        ' takes its place.
        File.WriteAllText(Dir(CConfigDir.eCodDir.c_DIR_VENTA) & "VEN01.DES", "nueva")
        File.WriteAllText(Dir(CConfigDir.eCodDir.c_DIR_VENTA) & "VEN02.DES", "otra")
        File.WriteAllText(Dir(CConfigDir.eCodDir.c_DIR_VentaBackup) & "VEN01.DES", "vieja")
        ' ALB01.DES exists only in the backup, and the keep test expects it gone afterwards.
        File.WriteAllText(Dir(CConfigDir.eCodDir.c_DIR_VentaBackup) & "ALB01.DES", "vieja")
        ' The empty report in the temp folder is expected to be deleted by the closing.
        File.WriteAllText(Dir(CConfigDir.eCodDir.c_DIR_TEMP) & "LISTADO.INF", "")
        ' Signature names start with the company code, so only 01000001.bmp should go and
        ' 02000001.bmp should stay.
        File.WriteAllText(Dir(CConfigDir.eCodDir.c_DIR_FIRMA) & "01000001.bmp", "")
        File.WriteAllText(Dir(CConfigDir.eCodDir.c_DIR_FIRMA) & "02000001.bmp", "")

        Dim stock As New CStockData
        ' OpenOrCreate lets the stock table be written whether or not a stock file is already
        ' there.
        stock.AbrirFichero(True, FileMode.OpenOrCreate)
        For Each fila As Decimal() In {New Decimal() {10, 5, 3, 1}, New Decimal() {2, 0, 2, 0}}
            Dim dr As CFileRow
            stock.CrearFileRow(dr)
            ' The code is chosen from the first value: the row starting with 10 is A1 and the
            ' other is B2.
            dr.Value(0) = If(fila(0) = 10, "A1", "B2")
            dr.Value(1) = "FAM"
            ' Every numeric column from 2 to 22 is zeroed first, so no column is left unset before
            ' the chosen ones are filled.
            For c As Integer = 2 To 22
                dr.Value(c) = 0D
            Next
            ' Columns 2, 5 and 8 hold 10, 5 and 3 for A1 and 2, 0 and 2 for B2. Folding them gives
            ' 10 + 5 - 3 = 12 and 2 + 0 - 2 = 0.
            dr.Value(2) = fila(0)
            dr.Value(5) = fila(1)
            dr.Value(8) = fila(2)
            ' Columns 11 to 22 get 1 for A1 and 0 for B2, so the keep test can see them cleared.
            For c As Integer = 11 To 22
                dr.Value(c) = fila(3)
            Next
            ' The search key is set to the code before InsertarOrdenado, so the rows stay ordered
            ' by code: A1, then B2.
            stock.ObjetoBusquedaDicotomica.Valor = dr.Value(0)
            stock.InsertarOrdenado(dr, stock.ObjetoBusquedaDicotomica)
        Next
        ' The table is closed and disposed here so the closing form can open the stock file
        ' itself.
        stock.CerrarFichero()
        stock.Dispose()
    End Sub

    Private Shared Function Ficheros(ByVal cod As CConfigDir.eCodDir) As String
        ' Each file becomes "name=content", so an empty file gives "name=". The list is sorted
        ' ordinally so the string does not depend on the order GetFiles returns, for example
        ' "VEN02.DES=otra".
        Dim nombres As List(Of String) = Directory.GetFiles(Dir(cod)).Select(Function(f) Path.GetFileName(f) & "=" & File.ReadAllText(f)).ToList()
        nombres.Sort(StringComparer.Ordinal)
        Return String.Join(",", nombres)
    End Function

    ''' <summary>Every row of a table, its columns as read.</summary>
    Private Shared Function Filas(ByVal t As CFileTable) As List(Of CFileRow)
        Dim r As New List(Of CFileRow)
        Dim dr As CFileRow
        t.AbrirFichero(True, FileMode.Open)
        Do
            ' Rows are read at positions 0, 1, 2 and so on. Reading one past the last row gives
            ' Nothing rather than an error, which ends the loop.
            t.LeerAleatorio(r.Count, dr)
            If dr Is Nothing Then Exit Do
            r.Add(dr)
        Loop
        t.CerrarFichero()
        t.Dispose()
        Return r
    End Function

    ''' <summary>frmCierre as the transfer shows it: choose the option, Borrar, answer the boxes.</summary>
    Private Shared Function Borrar(ByVal bVaciar As Boolean, ByVal ParamArray respuestas() As DialogResult) As List(Of String)
        Dim frm As New frmCierre
        ' Inicializar has to succeed before the form is shown.
        Assert.True(frm.Inicializar())
        Using d As New Dialogs(Function(f As Form)
                                   ' Only the closing form is handled. Other forms are left alone,
                                   ' and message boxes get the queued answers in order.
                                   If f IsNot frm Then Return False
                                   ' The radio button picks the mode before Borrar is clicked:
                                   ' rbtnVaciar empties the stock and rbtnMantener keeps it.
                                   CType(Entorno.Campo(f, If(bVaciar, "rbtnVaciar", "rbtnMantener")), RadioButton).Checked = True
                                   ' Clicked from the message loop, not from the timer, so the boxes it opens get answered.
                                   f.BeginInvoke(New Action(Sub()
                                                                CType(Entorno.Campo(f, "btnBorrar"), Button).PerformClick()
                                                                ' When the click leaves the selection at
                                                                ' c_ES_CANCEL, Salir is clicked as well, so the form
                                                                ' closes and MostrarForm returns.
                                                                If frm.m_ExitSeleccion = frmCierre.ExitSeleccion.c_ES_CANCEL Then CType(Entorno.Campo(f, "btnSalir"), Button).PerformClick()
                                                            End Sub))
                                   ' Returning True puts the form on the seen list, so the timer
                                   ' does not run the handler again on later ticks.
                                   Return True
                               End Function, respuestas)
            frm.MostrarForm(Nothing)
            frm.Dispose()
            ' The result is the message-box texts in the order they opened, with the exit
            ' selection's name as the last item.
            Dim r As New List(Of String)(d.Textos)
            r.Add(frm.m_ExitSeleccion.ToString())
            Return r
        End Using
    End Function

    <Fact>
    Public Sub BorrarConMantenerBacksUpTheSalesAndFoldsTheStock()
        Dim raiz As String = Entorno.Preparar(True)
        Try
            Escribir()
            ' In keep mode the confirmation is answered Yes and the completion box OK.
            Assert.Equal({"¿Seguro que quieres borrar las ventas?", "Proceso de borrado concluido con exito", "c_ES_OK"},
                         Borrar(False, DialogResult.Yes, DialogResult.OK).ToArray())
            Assert.Equal("VEN02.DES=otra", Ficheros(CConfigDir.eCodDir.c_DIR_VENTA))
            ' Only company 01's sale is moved. The backup now holds "nueva" in place of "vieja",
            ' and ALB01.DES has gone from it.
            Assert.Equal("VEN01.DES=nueva", Ficheros(CConfigDir.eCodDir.c_DIR_VentaBackup))
            Assert.False(File.Exists(Dir(CConfigDir.eCodDir.c_DIR_TEMP) & "LISTADO.INF"))
            Assert.Equal("02000001.bmp=", Ficheros(CConfigDir.eCodDir.c_DIR_FIRMA))

            Dim stock As List(Of CFileRow) = Filas(New CStockData)
            Assert.Equal({"A1", "B2"}, stock.Select(Function(dr) CStr(dr.Value(0)).Trim()).ToArray())
            ' The folded quantity ends in column 2: A1 gives 10 + 5 - 3 = 12 and B2 gives 2 - 2 =
            ' 0.
            Assert.Equal({12D, 0D}, stock.Select(Function(dr) CDec(dr.Value(2))).ToArray())
            For Each dr As CFileRow In stock
                ' After folding, columns 5 to 22 are all zero, including 11 to 22, which held 1
                ' for A1.
                For c As Integer = 5 To 22
                    Assert.True(CDec(dr.Value(c)) = 0D, "columna " & c)
                Next
            Next
        Finally
            Entorno.Limpiar(raiz)
        End Try
    End Sub

    <Fact>
    Public Sub BorrarConVaciarWritesAnUnloadNoteAndDeletesTheStock()
        Dim raiz As String = Entorno.Preparar(True)
        Try
            Escribir()
            Assert.Equal("c_ES_OK", Borrar(True, DialogResult.Yes, DialogResult.OK).Last())
            ' In empty mode the stock file itself is removed.
            Assert.False(File.Exists(New CStockData().Ruta))

            Dim cab As List(Of CFileRow) = Filas(New Tablas.Exportacion.CCargaCabeceraData)
            Dim lin As List(Of CFileRow) = Filas(New Tablas.Exportacion.CCargaLineaData)
            ' The unload note takes the first load number, and only A1 gets a line, carrying its
            ' folded 12. B2, at 0, gets no line.
            Assert.Equal({"001/000001|2"}, cab.Select(Function(dr) CStr(dr.Value(0)).Trim() & "|" & CStr(dr.Value(1)).Trim()).ToArray())
            Assert.Equal({"001/000001|2|A1|12"}, lin.Select(Function(dr) CStr(dr.Value(0)).Trim() & "|" & CStr(dr.Value(1)).Trim() & "|" & CStr(dr.Value(2)).Trim() & "|" & CDec(dr.Value(3)).ToString()).ToArray())

            ' The next note takes the next number.
            Dim s As String
            Dim n As Integer
            ' Writing the note moved the load counter on, so the next number ends in 000002.
            CContadorData.GetValor(CContadorData.CodContador.c_CONTADOR_CARGA, s, n)
            Assert.Equal("001/000002", s)
        Finally
            Entorno.Limpiar(raiz)
        End Try
    End Sub

    <Fact>
    Public Sub AFailedBackupStopsTheClosing()
        Dim raiz As String = Entorno.Preparar(True)
        Try
            Escribir()
            ' A folder where the sales file goes in the backup: the move fails.
            File.Delete(Dir(CConfigDir.eCodDir.c_DIR_VentaBackup) & "VEN01.DES")
            ' A folder with the sales file's name sits in the backup, so moving VEN01.DES there
            ' fails.
            Directory.CreateDirectory(Dir(CConfigDir.eCodDir.c_DIR_VentaBackup) & "VEN01.DES")
            ' Only Yes is queued, so any later box gets OK by default.
            Dim r As List(Of String) = Borrar(True, DialogResult.Yes)
            Assert.Equal("c_ES_CANCEL", r.Last())
            Assert.Contains(r, Function(t) t.Contains("Proceso NO concluido"))
            ' After the failure the stock file is still there and no note header has been written.
            Assert.True(File.Exists(New CStockData().Ruta))
            Assert.Empty(Filas(New Tablas.Exportacion.CCargaCabeceraData))
        Finally
            Entorno.Limpiar(raiz)
        End Try
    End Sub

    <Fact>
    Public Sub NoAtTheConfirmationDeletesNothing()
        Dim raiz As String = Entorno.Preparar(True)
        Try
            Escribir()
            ' The four folders are captured before the run, so the test can show that a No leaves
            ' every file and its content unchanged.
            Dim antes As String = Todo()
            Assert.Equal({"¿Seguro que quieres borrar las ventas?", "No se han borrado las ventas", "c_ES_CANCEL"},
                         Borrar(True, DialogResult.No, DialogResult.OK).ToArray())
            Assert.Equal(antes, Todo())
        Finally
            Entorno.Limpiar(raiz)
        End Try
    End Sub

    Private Shared Function Todo() As String
        ' The folder listings are joined in a fixed order. The stock table is not included.
        Return Ficheros(CConfigDir.eCodDir.c_DIR_VENTA) & Ficheros(CConfigDir.eCodDir.c_DIR_VentaBackup) & Ficheros(CConfigDir.eCodDir.c_DIR_TEMP) & Ficheros(CConfigDir.eCodDir.c_DIR_FIRMA)
    End Function
End Class
