Option Strict On

Partial Public Class frmTXFiles

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lvwFiles As System.Windows.Forms.ListView
    Friend WithEvents prgBar As System.Windows.Forms.ProgressBar
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents imgTX As System.Windows.Forms.ImageList
    Friend WithEvents prgTotal As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdCancelar As System.Windows.Forms.Button

    ' NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    ' Se puede modificar usando el Diseñador de Windows Forms.  
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmTXFiles))
        Me.lvwFiles = New System.Windows.Forms.ListView()
        Me.prgBar = New System.Windows.Forms.ProgressBar()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.imgTX = New System.Windows.Forms.ImageList()
        Me.prgTotal = New System.Windows.Forms.ProgressBar()
        Me.cmdCancelar = New System.Windows.Forms.Button()
        '
        'lvwFiles
        '
        Me.lvwFiles.Bounds = New System.Drawing.Rectangle(8, 48, 224, 200)
        '
        'prgBar
        '
        Me.prgBar.Bounds = New System.Drawing.Rectangle(8, 40, 224, 8)
        '
        'lblInfo
        '
        Me.lblInfo.Bounds = New System.Drawing.Rectangle(8, 8, 224, 16)
        '
        'imgTX
        '
        Me.imgTX.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.imgTX.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.imgTX.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        Me.imgTX.Images.Add(CType(resources.GetObject("resource3"), System.Drawing.Image))
        Me.imgTX.ImageSize = New System.Drawing.Size(16, 16)
        '
        'prgTotal
        '
        Me.prgTotal.Bounds = New System.Drawing.Rectangle(8, 32, 224, 8)
        '
        'cmdCancelar
        '
        Me.cmdCancelar.Bounds = New System.Drawing.Rectangle(8, 248, 224, 22)
        '
        'frmTXFiles
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.ClientSize = New System.Drawing.Size(634, 487)
        Me.ControlBox = False
        Me.cmdCancelar.Parent = Me
        Me.lvwFiles.Parent = Me
        Me.prgBar.Parent = Me
        Me.lblInfo.Parent = Me
        Me.prgTotal.Parent = Me
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Progreso de la Transferencia"

    End Sub
End Class
