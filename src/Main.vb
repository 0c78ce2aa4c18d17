Imports System.IO
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Preventa.Config

''' <summary>
''' Arranque del programa: tablas de configuración, empresa y agente, carpetas de datos y la
''' ventana principal.
''' </summary>
Public Module Main

    Public Sub Main()
        Dim Err As New CErrorDesc

        Err = Iniciar()
        If Err.MsgBoxError Then Return
        Application.Run(New frmPrincipal)
    End Sub

    ''' <summary>
    ''' Abre (o crea con sus valores por defecto) EMP.CFG y el fichero del agente, carga su primera
    ''' fila en CEmpresaData.Empresa y CAgenteData.Agente y crea las carpetas de datos.
    ''' </summary>
    Public Function Iniciar() As IErrorDesc
        Dim Err As New CErrorDesc
        Dim objEmpresa As CEmpresaData
        Dim objAgente As CAgenteData
        Dim dr As CFileRow
        Const c_Me As String = "Main::Iniciar()"

        Try
            Err = CTablasConfiguracion.Inicializar()
            If Err.IsError Then Return Err

            objEmpresa = New CEmpresaData
            Err = objEmpresa.AbrirFichero(True, FileMode.Open)
            If Err.IsError Then Return Err
            Err = objEmpresa.LeerAleatorio(0, dr)
            objEmpresa.CerrarFichero()
            If Err.IsError Then Return Err
            CEmpresaData.Empresa = dr

            dr = Nothing
            objAgente = New CAgenteData
            Err = objAgente.AbrirFichero(True, FileMode.Open)
            If Err.IsError Then Return Err
            Err = objAgente.LeerAleatorio(0, dr)
            objAgente.CerrarFichero()
            If Err.IsError Then Return Err
            CAgenteData.Agente = dr

            For Each CodDir As CConfigDir.eCodDir In [Enum].GetValues(GetType(CConfigDir.eCodDir))
                Directory.CreateDirectory(CConfigDir.GetDirectorio(CodDir))
            Next

        Catch ex As Exception
            Err.Publish(ex, c_Me)
        Finally
            If objEmpresa IsNot Nothing Then objEmpresa.Dispose()
            If objAgente IsNot Nothing Then objAgente.Dispose()
        End Try
        Return Err
    End Function

End Module
