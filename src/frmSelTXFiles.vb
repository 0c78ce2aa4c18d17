Option Explicit On
''' <summary>
''' Selección de los ficheros a transferir (modos S y O del servidor FTP)
''' </summary>
Public Class frmSelTXFiles
    Inherits PocketPC.frmBase

    ''' <summary>
    ''' Both menu items close with DialogResult.OK, so the caller must read ExitSeleccion to know
    ''' whether the selection was accepted.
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
    ''' Inicializar replaces it with an empty list, and mnuAceptar_Click rebuilds it from the
    ''' checked items. After a cancel it is still that empty list, not Nothing.
    ''' </summary>
    Private m_objOUTTXFiles As CTXFiles

    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuAceptar As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCancelar As System.Windows.Forms.MenuItem
    Friend WithEvents lblFicheros As System.Windows.Forms.Label
    Friend WithEvents lvwFicheros As System.Windows.Forms.ListView

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        InicializarDisposicionControles()
        'Traducir controles de la aplicación.
        Traducir(Me.mnuAceptar, "Aceptar")
        Traducir(Me.mnuCancelar, "Cancelar")
        Traducir(Me.lblFicheros, "Ficheros a transferir:")
        Traducir(Me, "Selección de Ficheros")
    End Sub

#Region " Windows Form Designer generated code "
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.mnuAceptar = New System.Windows.Forms.MenuItem
        Me.mnuCancelar = New System.Windows.Forms.MenuItem
        Me.lblFicheros = New System.Windows.Forms.Label
        Me.lvwFicheros = New System.Windows.Forms.ListView
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.Add(Me.mnuAceptar)
        Me.mnuMain.MenuItems.Add(Me.mnuCancelar)
        '
        'lblFicheros
        '
        Me.lblFicheros.Bounds = New System.Drawing.Rectangle(8, 8, 224, 16)
        '
        'lvwFicheros
        '
        Me.lvwFicheros.CheckBoxes = True
        Me.lvwFicheros.FullRowSelect = True
        Me.lvwFicheros.View = System.Windows.Forms.View.Details
        Me.lvwFicheros.Bounds = New System.Drawing.Rectangle(8, 24, 224, 200)
        '
        'frmSelTXFiles
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.ControlBox = False
        Me.lblFicheros.Parent = Me
        Me.lvwFicheros.Parent = Me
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

    ''' <summary>Los ficheros marcados al aceptar</summary>
    Public ReadOnly Property OUTTXFiles() As CTXFiles
        Get
            Return Me.m_objOUTTXFiles
        End Get
    End Property

    ''' <summary>
    ''' Muestra los ficheros de la lista, sin marcar, para que el usuario marque los que se
    ''' transfieren.
    ''' </summary>
    Public Function Inicializar(ByVal objTXFiles As CTXFiles, ByVal bSoloCabeceras As Boolean, ByVal dir As eTXDirection) As Boolean
        Dim oError As New Intersoft.Errors.CErrorDesc
        Dim oItem As System.Windows.Forms.ListViewItem

        Try
            ' Created before the view fills, so OUTTXFiles is an empty list if the user cancels or
            ' if an exception occurs after this line.
            m_objOUTTXFiles = New CTXFiles

            ' Columns and items are cleared so a second call rebuilds the view instead of
            ' appending to it.
            Me.lvwFicheros.Columns.Clear()
            Me.lvwFicheros.Items.Clear()
            ' Column widths of 120 and 90 add up to 210 pixels, which fits within the list's width
            ' of 224.
            Me.lvwFicheros.Columns.Add(Traducir("Fichero"), 120, HorizontalAlignment.Left)
            Me.lvwFicheros.Columns.Add(Traducir("Tipo"), 90, HorizontalAlignment.Left)
            For Each objFile As CTXFile In objTXFiles
                ' The first column shows the file's default indexed value at the position given by
                ' FileNameOrigen.
                oItem = New System.Windows.Forms.ListViewItem(objFile(objFile.FileNameOrigen))
                ' Only e_Importacion is labelled Importación; every other direction, including
                ' synchronisation, shows Exportación.
                If objFile.Direcion = eTXDirection.e_Importacion Then
                    oItem.SubItems.Add(Traducir("Importación"))
                Else
                    oItem.SubItems.Add(Traducir("Exportación"))
                End If
                ' The CTXFile is kept in Tag so mnuAceptar_Click can collect it without searching.
                oItem.Tag = objFile
                Me.lvwFicheros.Items.Add(oItem)
            Next
        Catch ex As Exception
            oError.Publish(ex, "frmSelTXFiles::Inicializar")
        End Try
        Return Not oError.MsgBoxError()
    End Function

    Private Sub mnuAceptar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAceptar.Click
        ' Rebuilt from scratch on each Aceptar; unchecked items are left out, and the order
        ' follows the list view.
        m_objOUTTXFiles = New CTXFiles
        For Each oItem As System.Windows.Forms.ListViewItem In Me.lvwFicheros.Items
            ' Accepting with nothing checked is allowed, and returns an empty list together with
            ' ACEPTAR.
            If oItem.Checked Then m_objOUTTXFiles.Agregar(CType(oItem.Tag, CTXFile))
        Next
        Me.m_ExitSeleccion = eExitSeleccion.c_ES_ACEPTAR
        Me.CerrarForm(DialogResult.OK)
    End Sub

    Private Sub mnuCancelar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCancelar.Click
        Me.m_ExitSeleccion = eExitSeleccion.c_ES_CANCEL
        ' Returns OK like Aceptar does; only ExitSeleccion marks the cancellation.
        Me.CerrarForm(DialogResult.OK)
    End Sub
End Class
