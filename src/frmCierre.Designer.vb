Partial Class frmCierre

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents rbtnVaciar As System.Windows.Forms.RadioButton
    Friend WithEvents rbtnMantener As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnSalir As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnSalir = New System.Windows.Forms.Button
        Me.btnBorrar = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.rbtnVaciar = New System.Windows.Forms.RadioButton
        Me.rbtnMantener = New System.Windows.Forms.RadioButton
        Me.Label1 = New System.Windows.Forms.Label
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.mnuMain = New System.Windows.Forms.MainMenu
        '
        'btnSalir
        '
        Me.btnSalir.Text = "Salir"
        Me.btnSalir.Location = New System.Drawing.Point(152, 224)
        '
        'btnBorrar
        '
        Me.btnBorrar.Text = "Borrar"
        Me.btnBorrar.Location = New System.Drawing.Point(22, 224)
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(192, Byte), CType(128, Byte))
        Me.Panel1.Controls.Add(Me.rbtnVaciar)
        Me.Panel1.Controls.Add(Me.rbtnMantener)
        Me.Panel1.Bounds = New System.Drawing.Rectangle(8, 104, 224, 80)
        '
        'rbtnVaciar
        '
        Me.rbtnVaciar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular)
        Me.rbtnVaciar.Bounds = New System.Drawing.Rectangle(16, 47, 192, 18)
        Me.rbtnVaciar.Text = "Vaciar el Camion"
        '
        'rbtnMantener
        '
        Me.rbtnMantener.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular)
        Me.rbtnMantener.Bounds = New System.Drawing.Rectangle(16, 15, 208, 18)
        Me.rbtnMantener.Text = "Mantener Stock del camion"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold)
        Me.Label1.Bounds = New System.Drawing.Rectangle(8, 16, 228, 88)
        Me.Label1.Text = "Esta opcion borra las ventas del terminal. Verifique que la descarga se ha efectu" & _
        "ado correctamente antes del borrado."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Bounds = New System.Drawing.Rectangle(8, 208, 224, 8)
        Me.ProgressBar1.Visible = False
        '
        'frmCierre
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(224, Byte), CType(192, Byte))
        Me.ControlBox = False
        Me.btnSalir.Parent = Me
        Me.btnBorrar.Parent = Me
        Me.Panel1.Parent = Me
        Me.Label1.Parent = Me
        Me.ProgressBar1.Parent = Me
        Me.MaximizeBox = False
        Me.Menu = mnuMain
        Me.MinimizeBox = False
        Me.Text = "Borrado de Ventas"

    End Sub
    Friend WithEvents btnBorrar As System.Windows.Forms.Button
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu

End Class
