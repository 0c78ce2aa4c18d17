Imports PocketPC.Intersoft.Database.Tablas.Configuracion

''' <summary>
''' Base de los formularios: disposición de los controles del diseñador (pantalla de 240 de
''' ancho), traducción de los textos, mostrar y cerrar.
''' </summary>
Public Class frmBase
    Inherits Form

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Ajusta el área del formulario a los controles que el diseñador colocó para la pantalla
    ''' del Pocket PC (240 x 268), con barras de desplazamiento si no caben.
    ''' </summary>
    Public Sub InicializarDisposicionControles()
        Dim iAncho As Integer = 240
        Dim iAlto As Integer = 268
        Dim ctl As Control

        For Each ctl In Me.Controls
            iAncho = Math.Max(iAncho, ctl.Right)
            iAlto = Math.Max(iAlto, ctl.Bottom)
        Next
        Me.ClientSize = New Size(iAncho, iAlto)
        Me.AutoScroll = True
    End Sub

#Region "Traducción"
    Public Sub Traducir(ByVal Control As Control, ByVal Texto As String)
        Control.Text = CIdiomaData.TRANS(Texto)
    End Sub

    Public Sub Traducir(ByVal Menu As MenuItem, ByVal Texto As String)
        Menu.Text = CIdiomaData.TRANS(Texto)
    End Sub

    Public Function Traducir(ByVal Texto As String) As String
        Return CIdiomaData.TRANS(Texto)
    End Function
#End Region

#Region "Mostrar y cerrar"
    ''' <summary>
    ''' Con bWaitLoop muestra el formulario modal y devuelve su resultado; si no, lo muestra y
    ''' vuelve en seguida.
    ''' </summary>
    Public Overridable Function MostrarForm(ByVal frmParent As Form, Optional ByVal bWaitLoop As Boolean = True) As DialogResult
        If bWaitLoop Then
            Return Me.ShowDialog(frmParent)
        End If
        Me.Show(frmParent)
        Return Me.DialogResult
    End Function

    Public Function CerrarForm(ByVal Resultado As DialogResult) As DialogResult
        Me.DialogResult = Resultado
        Me.Close()
        Return Resultado
    End Function
#End Region

End Class
