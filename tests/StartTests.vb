Imports System.Reflection
Imports System.Windows.Forms
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Tools.PocketPC

''' <summary>
''' The program folder's EMP.CFG and AGE.CFG as the program seeds them, with the company's data
''' root moved to a temporary folder; the screens' Friend members.
''' </summary>
Friend Module Entorno
    Public Function Preparar(ByVal bIniciar As Boolean) As String
        ' Eight GUID characters give a short unique name. The folder is not created here; the Main
        ' test checks that start-up creates the program's folders under it.
        Dim raiz As String = Path.Combine(Path.GetTempPath(), "hd" & Guid.NewGuid().ToString("N").Substring(0, 8)) & "/"
        ' The assertion below requires that opening EMP.CFG with FileMode.Open succeeds right
        ' after this delete, which leaves the seeded company file to edit.
        Borrar()
        Dim emp As New CEmpresaData
        Dim dr As CFileRow
        Assert.False(CType(emp.AbrirFichero(True, FileMode.Open), Intersoft.Errors.CErrorDesc).IsError)
        ' Record 0 is the seeded company, and only its data path column is changed.
        emp.LeerAleatorio(0, dr)
        dr.Value(CEmpresaData.CampoIndex.c_DATOS_PATH) = raiz
        emp.Modificar(dr)
        emp.CerrarFichero()
        emp.Dispose()
        ' With bIniciar, the program's start-up runs here and must return an empty error text.
        If bIniciar Then Assert.Equal("", PocketPC.Main.Iniciar().ToString())
        Return raiz
    End Function

    Public Sub Borrar()
        For Each f As String In {"EMP.CFG", "AGE.CFG"}
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f))
        Next
    End Sub

    ''' <summary>
    ''' The Exists check lets cleanup run even when nothing created the data folder.
    ''' </summary>
    Public Sub Limpiar(ByVal raiz As String)
        Borrar()
        CEmpresaData.Empresa = Nothing
        CAgenteData.Agente = Nothing
        If Directory.Exists(raiz) Then Directory.Delete(raiz, True)
    End Sub

    ''' <summary>A Friend member (control, menu item) of a screen.</summary>
    Public Function Campo(ByVal f As Object, ByVal nombre As String) As Object
        ' The lookup is for an instance property, public or not, because the screens expose their
        ' controls as properties; an unknown name makes GetProperty return Nothing, and GetValue
        ' then throws.
        Return f.GetType().GetProperty(nombre, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(f, Nothing)
    End Function
End Module

<Collection("Global")>
Public Class StartTests
    <Fact>
    Public Sub MainOpensTheMainWindowOverTheSeededFiles()
        Dim raiz As String = Entorno.Preparar(False)
        Dim menus As New List(Of String)
        Try
            ' The handler records the main window's top-level menu texts and then closes the
            ' window, which lets Main return.
            Using d As New Dialogs(Function(f As Form)
                                       If Not TypeOf f Is frmPrincipal Then Return False
                                       For Each m As MenuItem In f.Menu.MenuItems
                                           menus.Add(m.Text)
                                       Next
                                       f.Close()
                                       Return True
                                   End Function)
                PocketPC.Main.Main()
            End Using
            Assert.Equal({"Exportar", "Importar", "Sincronizar", "Enviar backup", "Conexión RAS", "Salir"}, menus.ToArray())
            Assert.Equal("01", CEmpresaData.CodigoEmpresa)
            ' The agent code comes from the seeded AGE.CFG, so it is "001" here rather than the
            ' "7" that EntornoTablas installs.
            Assert.Equal("001", CAgenteData.CodigoAgente)
            ' Every directory code must resolve to a folder that exists after start-up.
            For Each cod As CConfigDir.eCodDir In [Enum].GetValues(GetType(CConfigDir.eCodDir))
                Assert.True(Directory.Exists(CConfigDir.GetDirectorio(cod)), cod.ToString())
            Next
            ' A sales folder under the temporary root shows that the data path changed in Preparar
            ' was used.
            Assert.StartsWith(raiz, CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VENTA))
        Finally
            Entorno.Limpiar(raiz)
        End Try
    End Sub
End Class

<Collection("Global")>
Public Class DeviceTests
    Private Shared Function Reloj() As Date
        Dim t As Intersoft.CEWinAPI.Time.SystemTime
        Intersoft.CEWinAPI.Time.GetLocalTime(t)
        ' The Date is built to the second, so milliseconds never take part in the comparisons.
        Return New Date(t.wYear, t.wMonth, t.wDay, t.wHour, t.wMinute, t.wSecond)
    End Function

    <Fact>
    Public Sub DateTimeUtilitySetsTheDeviceClock()
        ' The 999 milliseconds are lost, since Reloj reads only to the second.
        Assert.True(DateTimeUtility.SetDateTime(New Date(2020, 2, 29, 13, 45, 10, 999)))
        Assert.Equal(New Date(2020, 2, 29, 13, 45, 10), Reloj())

        Assert.True(DateTimeUtility.SetDate(2021, 3, 4))
        ' SetDate keeps the time of day: the clock, read after ahora, must show a time no later
        ' than ahora and at most 5 seconds earlier.
        Dim ahora As Date = Date.Now
        Assert.Equal(New Date(2021, 3, 4), Reloj().Date)
        Assert.InRange(Reloj().TimeOfDay, ahora.TimeOfDay.Subtract(TimeSpan.FromSeconds(5)), ahora.TimeOfDay)

        Assert.True(DateTimeUtility.SetTime(8, 30, 0))
        ' SetTime keeps the current date and sets the seconds to zero.
        Assert.Equal(Date.Today.AddHours(8).AddMinutes(30), Reloj())
    End Sub

    <Fact>
    Public Sub InputPanelKeepsItsShownState()
        InputPanel.ShowInputPanel(True)
        Assert.True(InputPanel.IsVisibleElSIP())
        InputPanel.ShowInputPanel(False)
        Assert.False(InputPanel.IsVisibleElSIP())
    End Sub

    <Fact>
    Public Sub MostrarMenuAddsAndRemovesAnItemOnce()
        Dim menu As New MainMenu
        Dim item As New MenuItem("Cancelar")
        PocketPCElements.MostrarMenu(menu, item, True)
        ' Adding the same item a second time leaves a single menu entry.
        PocketPCElements.MostrarMenu(menu, item, True)
        Assert.Equal(1, menu.MenuItems.Count)
        PocketPCElements.MostrarMenu(menu, item, False)
        Assert.Equal(0, menu.MenuItems.Count)
    End Sub

    <Fact>
    Public Sub MoverAlFrenteBringsTheFormForwardAndCWaitCursorShowsTheWaitCursor()
        Using atras As New Form With {.Text = "Atras"}, delante As New Form With {.Text = "Delante"}
            atras.Show()
            delante.Show()
            delante.Focus()
            ' DoEvents lets activation and focus messages run before focus is checked.
            Application.DoEvents()
            Assert.False(atras.ContainsFocus)
            PocketPCElements.MoverAlFrente(atras)
            Application.DoEvents()
            Assert.True(atras.ContainsFocus)
        End Using

        CWaitCursor.ShowWaitCursor(True)
        ' Assert.Same compares the shared cursor objects by reference.
        Assert.Same(Cursors.WaitCursor, Cursor.Current)
        CWaitCursor.ShowWaitCursor(False)
        Assert.Same(Cursors.Default, Cursor.Current)
    End Sub
End Class
