' Lets the user pick which dial-up (RAS) connection an FTP server configuration row uses, and
' shows that connection's details. Inicializar must run first: it keeps the row, lists the
' device's RAS entries in the combo behind a "no connection" item, and selects and shows the
' stored one. The m_bLoading flag stops the selection handler from reloading details while the
' list is filled. Accept writes the chosen name into the same row and saves it through the FTP
' server table. Accept and Cancel both close with DialogResult.OK, so callers must read
' ExitSeleccion to tell them apart.
Option Explicit On
Public Class frmMantConexionRas
    Public Enum eExitSeleccion
        c_ES_CANCEL = 0
        c_ES_OK = 1
    End Enum
    ''' <summary>
    ''' Starts as cancel, so any close that does not go through a successful Accept reports cancel.
    ''' </summary>
    Dim m_ExitSeleccion As eExitSeleccion = eExitSeleccion.c_ES_CANCEL

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        InicializarDisposicionControles()
        'Traducir controles de la aplicación.
        Traducir(Me.mnuAceptar, "Aceptar")
        Traducir(Me.mnuCancelar, "Cancelar")
        Traducir(Me.Label1, "Conexion RAS:")
        Traducir(Me.Label2, "Servidor FTP:")
        Traducir(Me.Label3, "Usuario:")
        Traducir(Me.Label4, "Telefono:")
        Traducir(Me.Label5, "Country C.:")
        Traducir(Me.Label6, "Area C.:")
        Traducir(Me.Label7, "Dispositivo:")
        Traducir(Me.Label8, "Dominio:")
        Traducir(Me, "Mantenimiento de Conexiones")
        'End Traducir
    End Sub

    Public ReadOnly Property ExitSeleccion() As eExitSeleccion
        Get
            Return Me.m_ExitSeleccion
        End Get
    End Property
    ''' <summary>
    ''' The row given to Inicializar; Accept edits it in place and then saves it.
    ''' </summary>
    Protected m_drServidor As Intersoft.Database.CFileRow
    ''' <summary>
    ''' True while Inicializar fills the combo, so selection changes made by the code do not trigger
    ''' a second details load.
    ''' </summary>
    Protected m_bLoading As Boolean

    Public Function Inicializar(ByVal drServidorFTP As Intersoft.Database.CFileRow) As Boolean
        Dim oError As New Intersoft.Errors.CErrorDesc
        Dim sEntries As String
        Dim data() As String
        Dim oItem As Intersoft.Controls.CListItem
        Dim sIDCon As String

        Me.m_bLoading = True
        Me.m_drServidor = drServidorFTP
        Me.txtServidorFTP.Text = CStr(drServidorFTP.Value(Intersoft.Database.Tablas.Configuracion.CServidorFTPData.eFields.ServidorFTP)).Trim

        sIDCon = CStr(drServidorFTP.Value(Intersoft.Database.Tablas.Configuracion.CServidorFTPData.eFields.ConexionRAS)).Trim

        ' The entries come back as one string separated by backslashes. For example, "Work\Home\"
        ' splits into "Work", "Home" and "", and the empty piece is dropped by the length test
        ' below.
        oError = Intersoft.RAS.CRASCom.GetConnectionsEntries(sEntries)
        If oError.MsgBoxError Then Return False
        data = sEntries.Split("\"c)

        Me.cmbConexionesRAS.Items.Clear()

        '  Creamos el elemento de sin conexion.
        oItem = New Intersoft.Controls.CListItem(Traducir("<Sin conexion>"), "")
        Me.cmbConexionesRAS.Items.Add(oItem)
        ' An empty stored name selects the "no connection" item and clears the detail fields.
        If sIDCon.Length = 0 Then
            Me.cmbConexionesRAS.SelectedItem = oItem
            oError = Me.FillConexionData("")
            If oError.MsgBoxError Then Return False
        End If

        Dim entry As String
        For Each entry In data
            entry = entry.Trim
            ' A trimmed entry is kept only if it is non-empty and starts with neither a backquote
            ' nor a NUL character; AndAlso ensures Substring is never called on an empty string.
            If entry.Length > 0 AndAlso ((entry.Substring(0, 1) <> "`") And (Asc(entry.Substring(0, 1)) <> 0)) Then
                ' Si la conexion esta vacia y aparece el caracter de error lo descartamos.
                oItem = New Intersoft.Controls.CListItem(entry, entry)
                Me.cmbConexionesRAS.Items.Add(oItem)
                ' If no entry equals the stored name, nothing is selected, and the detail fields
                ' are not filled.
                If sIDCon = entry Then
                    Me.cmbConexionesRAS.SelectedItem = oItem
                    oError = Me.FillConexionData(entry)
                    If oError.MsgBoxError Then Return False
                End If
            End If
        Next entry
        m_bLoading = False
        Return True
    End Function

    Private Sub cmbConexionesRAS_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbConexionesRAS.SelectedValueChanged
        Dim oErr As New Intersoft.Errors.CErrorDesc

        Try
            If Me.m_bLoading = False Then
                Dim oItem As Intersoft.Controls.CListItem
                Dim sIDCon As String

                ' Si estamos cargando echamos de la funcion.
                oItem = CType(Me.cmbConexionesRAS.SelectedItem, Intersoft.Controls.CListItem)
                ' The "no connection" item carries "", so selecting it clears the fields.
                sIDCon = CStr(oItem.m_ItemData)
                oErr = Me.FillConexionData(sIDCon)
            End If
        Catch ex As Exception
            oErr.Publish(ex)
        End Try
        ' A returned error and a caught exception both end up in oErr and are reported by this one
        ' call.
        oErr.MsgBoxError()
    End Sub

    Private Function FillConexionData(ByVal NombreConexion As String) As Intersoft.Errors.IErrorDesc
        Dim oErr As New Intersoft.Errors.CErrorDesc
        Const cMethod As String = "frmMantConexionRAS:FillConexionData)"

        Try
            ' An empty name means no connection, so the fields are cleared without querying RAS.
            If NombreConexion.Length = 0 Then
                Me.txtAreaCode.Text = ""
                Me.txtCountryCode.Text = ""
                Me.txtDispositivo.Text = ""
                Me.txtTelefono.Text = ""
                Me.txtUsuario.Text = ""
                Me.txtDominio.Text = ""
            Else
                Dim sDispositivo As String
                Dim sDominio As String
                Dim sUsuario As String
                Dim sPassword As String
                Dim vCountryCode As Integer
                Dim sTelefono As String
                Dim sAreaCode As String
                Dim sTipoDispositivo As String

                ' The password is read but never shown. The numeric country code is shown as text;
                ' for example, 34 becomes "34".
                oErr = Intersoft.RAS.CRASCom.GetRasData(NombreConexion, sUsuario, sPassword, sDominio, vCountryCode, sTelefono, sAreaCode, sDispositivo, sTipoDispositivo)
                ' On failure the fields keep whatever they showed before.
                If oErr.IsError Then Return oErr
                Me.txtAreaCode.Text = sAreaCode
                Me.txtCountryCode.Text = vCountryCode.ToString
                Me.txtDispositivo.Text = sDispositivo
                Me.txtTelefono.Text = sTelefono
                Me.txtUsuario.Text = sUsuario
                Me.txtDominio.Text = sDominio
            End If
        Catch ex As Exception
            oErr.Publish(ex, cMethod)
        End Try
        Return oErr
    End Function
    Private Sub mnuAceptar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAceptar.Click
        Dim oTable As Intersoft.Database.Tablas.Configuracion.CServidorFTPData
        Dim oError As New Intersoft.Errors.CErrorDesc

        Try
            Dim oItem As Intersoft.Controls.CListItem

            oItem = CType(Me.cmbConexionesRAS.SelectedItem, Intersoft.Controls.CListItem)
            ' The "no connection" item carries an empty value, so choosing it stores an empty RAS
            ' connection name. With nothing chosen (a stored name no longer on the device) the
            ' stored name is kept.
            If oItem IsNot Nothing Then Me.m_drServidor.Value(Intersoft.Database.Tablas.Configuracion.CServidorFTPData.eFields.ConexionRAS) = CStr(oItem.m_ItemData).Trim
            oTable = New Intersoft.Database.Tablas.Configuracion.CServidorFTPData
            ' Opens the table for writing and creates the file if it is missing; Finally disposes
            ' it on every path, early Returns included.
            oError = oTable.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If oError.MsgBoxError Then Return

            oError = oTable.Modificar(Me.m_drServidor)
            If oError.MsgBoxError Then Return

            ' Set to OK only after Modificar succeeds.
            Me.m_ExitSeleccion = eExitSeleccion.c_ES_OK
            Me.CerrarForm(DialogResult.OK)
        Catch ex As Exception
            oError.Publish(ex)
        Finally
            If Not oTable Is Nothing Then
                oTable.Dispose()
                oTable = Nothing
            End If
        End Try
        ' Reached on success or after an exception; an early Return has already shown its error
        ' and skips this.
        oError.MsgBoxError()
    End Sub

    Private Sub mnuCancelar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCancelar.Click
        Me.m_ExitSeleccion = eExitSeleccion.c_ES_CANCEL
        ' Cancel also passes DialogResult.OK; only ExitSeleccion marks it as cancelled.
        Me.CerrarForm(DialogResult.OK)
    End Sub
End Class
