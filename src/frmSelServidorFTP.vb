Option Explicit On
''' <summary>
''' Selección del servidor FTP cuando hay más de uno configurado
''' </summary>
Public Class frmSelServidorFTP
    Inherits PocketPC.frmBase

    ''' <summary>
    ''' Read by the caller after the modal form closes. Both menu items close with DialogResult.OK,
    ''' so this value, not the dialog result, tells acceptance from cancellation.
    ''' </summary>
    Public Enum eExitSeleccion
        c_ES_CANCEL = 0
        c_ES_ACEPTAR = 1
    End Enum

    ''' <summary>
    ''' Empieza en CANCEL: cerrar la pantalla de cualquier forma que no sea Aceptar es cancelar.
    ''' </summary>
    Private m_ExitSeleccion As eExitSeleccion = eExitSeleccion.c_ES_CANCEL
    ''' <summary>
    ''' Stays Nothing until Aceptar is pressed with a server selected.
    ''' </summary>
    Private m_drServidor As Intersoft.Database.CFileRow

    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuAceptar As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCancelar As System.Windows.Forms.MenuItem
    Friend WithEvents lblServidores As System.Windows.Forms.Label
    Friend WithEvents lstServidores As System.Windows.Forms.ListBox

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        InicializarDisposicionControles()
        'Traducir controles de la aplicación.
        Traducir(Me.mnuAceptar, "Aceptar")
        Traducir(Me.mnuCancelar, "Cancelar")
        Traducir(Me.lblServidores, "Servidor FTP:")
        Traducir(Me, "Selección de Servidor")
    End Sub

#Region " Windows Form Designer generated code "
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.mnuAceptar = New System.Windows.Forms.MenuItem
        Me.mnuCancelar = New System.Windows.Forms.MenuItem
        Me.lblServidores = New System.Windows.Forms.Label
        Me.lstServidores = New System.Windows.Forms.ListBox
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.Add(Me.mnuAceptar)
        Me.mnuMain.MenuItems.Add(Me.mnuCancelar)
        '
        'lblServidores
        '
        Me.lblServidores.Bounds = New System.Drawing.Rectangle(8, 8, 224, 16)
        '
        'lstServidores
        '
        Me.lstServidores.Bounds = New System.Drawing.Rectangle(8, 24, 224, 200)
        '
        'frmSelServidorFTP
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.ControlBox = False
        Me.lblServidores.Parent = Me
        Me.lstServidores.Parent = Me
        Me.MaximizeBox = False
        Me.Menu = Me.mnuMain
        Me.MinimizeBox = False

    End Sub
#End Region

    Public ReadOnly Property ExitSeleccion() As eExitSeleccion
        Get
            Return Me.m_ExitSeleccion
        End Get
    End Property

    ''' <summary>La fila del servidor elegido al aceptar</summary>
    Public ReadOnly Property ServidorFTP() As Intersoft.Database.CFileRow
        Get
            Return Me.m_drServidor
        End Get
    End Property

    ''' <summary>
    ''' Muestra el nombre (columna 1) de cada servidor; el primero queda seleccionado.
    ''' </summary>
    Public Function Inicializar(ByVal objServidores As Intersoft.Database.CFileRows) As Boolean
        Dim oError As New Intersoft.Errors.CErrorDesc

        Try
            ' Clearing first lets Inicializar be called again without duplicating the list.
            Me.lstServidores.Items.Clear()
            For Each drServidor As Intersoft.Database.CFileRow In objServidores
                ' Each item shows column 1 of the row, trimmed, and carries the row itself, which
                ' mnuAceptar_Click reads back. An exception stops the loop and leaves the servers
                ' added so far.
                Me.lstServidores.Items.Add(New Intersoft.Controls.CListItem(CStr(drServidor.Value(1)).Trim, drServidor))
            Next
            ' Preselecting the first server lets Aceptar work straight away; with no servers
            ' nothing is selected.
            If Me.lstServidores.Items.Count > 0 Then Me.lstServidores.SelectedIndex = 0
        Catch ex As Exception
            oError.Publish(ex, "frmSelServidorFTP::Inicializar")
        End Try
        ' Any error is shown here and False is returned, so the caller can skip showing the form.
        Return Not oError.MsgBoxError()
    End Function

    Private Sub mnuAceptar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAceptar.Click
        Dim oItem As Intersoft.Controls.CListItem = CType(Me.lstServidores.SelectedItem, Intersoft.Controls.CListItem)

        ' With no selection, which happens when the list is empty, Aceptar does nothing and the
        ' form stays open.
        If oItem Is Nothing Then Return
        Me.m_drServidor = CType(oItem.m_ItemData, Intersoft.Database.CFileRow)
        Me.m_ExitSeleccion = eExitSeleccion.c_ES_ACEPTAR
        ' CerrarForm sets DialogResult before Close, so ShowDialog in MostrarForm returns OK.
        Me.CerrarForm(DialogResult.OK)
    End Sub

    Private Sub mnuCancelar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCancelar.Click
        ' Closes with OK as well, so callers must check ExitSeleccion to detect cancellation.
        Me.m_ExitSeleccion = eExitSeleccion.c_ES_CANCEL
        Me.CerrarForm(DialogResult.OK)
    End Sub
End Class
