Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.FTP

''' <summary>
''' Ventana principal: un elemento del menú por trabajo.
''' </summary>
Public Class frmPrincipal
    Inherits frmBase

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to each menu item's Click event.
    ''' </summary>
    Friend WithEvents mnuMain As MainMenu
    Friend WithEvents mnuExportar As MenuItem
    Friend WithEvents mnuImportar As MenuItem
    Friend WithEvents mnuSincronizar As MenuItem
    Friend WithEvents mnuBackup As MenuItem
    Friend WithEvents mnuConexionRAS As MenuItem
    Friend WithEvents mnuSalir As MenuItem

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        ' Runs after InitializeComponent so the controls exist. The menu is not in Controls, so
        ' the form takes the 240 x 268 minimum.
        InicializarDisposicionControles()
        ' The menu items get their only text here, from the translation table.
        Traducir(mnuExportar, "Exportar")
        Traducir(mnuImportar, "Importar")
        Traducir(mnuSincronizar, "Sincronizar")
        Traducir(mnuBackup, "Enviar backup")
        Traducir(mnuConexionRAS, "Conexión RAS")
        Traducir(mnuSalir, "Salir")
        Traducir(Me, "Comunicaciones")
    End Sub

    Private Sub InitializeComponent()
        Me.mnuMain = New MainMenu
        Me.mnuExportar = New MenuItem
        Me.mnuImportar = New MenuItem
        Me.mnuSincronizar = New MenuItem
        Me.mnuBackup = New MenuItem
        Me.mnuConexionRAS = New MenuItem
        Me.mnuSalir = New MenuItem
        Me.mnuMain.MenuItems.Add(Me.mnuExportar)
        Me.mnuMain.MenuItems.Add(Me.mnuImportar)
        Me.mnuMain.MenuItems.Add(Me.mnuSincronizar)
        Me.mnuMain.MenuItems.Add(Me.mnuBackup)
        Me.mnuMain.MenuItems.Add(Me.mnuConexionRAS)
        Me.mnuMain.MenuItems.Add(Me.mnuSalir)
        Me.Menu = Me.mnuMain
        Me.MaximizeBox = False
    End Sub

    ''' <summary>
    ''' Elige el servidor FTP y transfiere con él; muestra el error que devuelva.
    ''' </summary>
    Private Sub Transferir(ByVal bBackup As Boolean, ByVal dir As eTXDirection)
        Dim Err As New CErrorDesc
        Dim drServidor As CFileRow
        Dim bOk As Boolean
        ' A new Comunicacion is created for each transfer, while choosing the server goes through
        ' a shared method.
        Dim objComunicacion As New Comunicacion

        ' drServidor and bOk are filled by reference; bOk False means no server was chosen.
        Err = Comunicacion.SeleccionarServidorFTP(Me, drServidor, bOk)
        ' MsgBoxError shows any error and returns True, so the method stops on an error or on a
        ' cancelled choice.
        If Err.MsgBoxError Or Not bOk Then Return
        ' bOk is reused by reference and not read afterwards; only the returned error is shown.
        Err = objComunicacion.TransferirArchivos(Me, drServidor, bBackup, dir, bOk)
        Err.MsgBoxError()
    End Sub

    Private Sub mnuExportar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExportar.Click
        Transferir(False, eTXDirection.e_Exportacion)
    End Sub

    Private Sub mnuImportar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuImportar.Click
        Transferir(False, eTXDirection.e_Importacion)
    End Sub

    Private Sub mnuSincronizar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSincronizar.Click
        Transferir(False, eTXDirection.e_Sincronizacion)
    End Sub

    Private Sub mnuBackup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuBackup.Click
        ' A backup is an export with bBackup True; how that flag changes the transfer is decided
        ' inside TransferirArchivos.
        Transferir(True, eTXDirection.e_Exportacion)
    End Sub

    Private Sub mnuConexionRAS_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuConexionRAS.Click
        Dim Err As New CErrorDesc
        Dim drServidor As CFileRow
        Dim bOk As Boolean
        Dim frm As frmMantConexionRas

        Err = Comunicacion.SeleccionarServidorFTP(Me, drServidor, bOk)
        If Err.MsgBoxError Or Not bOk Then Return
        frm = New frmMantConexionRas
        Try
            ' The form is shown modally only if Inicializar succeeds; Finally disposes it whether
            ' it was shown, refused or threw.
            If frm.Inicializar(drServidor) Then frm.MostrarForm(Me)
        Finally
            frm.Dispose()
        End Try
    End Sub

    Private Sub mnuSalir_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSalir.Click
        ' Closing the main form ends Application.Run in Main, and with it the program.
        Me.Close()
    End Sub

End Class
