Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database.Tablas.Configuracion

Namespace Intersoft.Preventa.Config

    ''' <summary>
    ''' Folders of the program and of the loaded company. c_DIR_APP is the program's own folder;
    ''' the others come from the company row: a folder with its own path column uses it when it is
    ''' not blank, and every other folder is a subfolder of the company's data root. Every folder
    ''' returned ends with a separator. Nothing here creates a folder.
    ''' </summary>
    Public Class CConfigDir

        Public Enum eCodDir
            c_DIR_APP = 0
            c_DIR_CONFIG
            c_DIR_DATOS
            c_DIR_TEMP
            c_DIR_VENTA
            c_DIR_VentaBackup
            c_DIR_FIRMA
            c_DIR_IMAGES
            c_DIR_INFORME
            c_DIR_VARIOS
        End Enum

        Public Shared Function GetDirectorio(ByVal CodDir As eCodDir) As String
            Dim Columna As CEmpresaData.CampoIndex = CEmpresaData.CampoIndex.c_DATOS_PATH
            Dim SubDir As String = ""
            Dim Dir As String

            Select Case CodDir
                Case eCodDir.c_DIR_APP
                    Return ConSeparador(AppDomain.CurrentDomain.BaseDirectory)
                Case eCodDir.c_DIR_CONFIG
                    Columna = CEmpresaData.CampoIndex.c_DATOS_PATH_CONFIG : SubDir = "Config"
                Case eCodDir.c_DIR_DATOS
                    Columna = CEmpresaData.CampoIndex.c_DATOS_PATH_DATOS : SubDir = "Datos"
                Case eCodDir.c_DIR_IMAGES
                    Columna = CEmpresaData.CampoIndex.c_DATOS_PATH_IMAGEN : SubDir = "Imagenes"
                Case eCodDir.c_DIR_TEMP
                    Columna = CEmpresaData.CampoIndex.c_DATOS_PATH_TEMP : SubDir = "Temp"
                Case eCodDir.c_DIR_VENTA
                    Columna = CEmpresaData.CampoIndex.c_DATOS_PATH_VENTA : SubDir = "Venta"
                Case eCodDir.c_DIR_FIRMA
                    Columna = CEmpresaData.CampoIndex.c_DATOS_PATH_FIRMA : SubDir = "Firma"
                Case eCodDir.c_DIR_VentaBackup
                    SubDir = "VentaBackup"
                Case eCodDir.c_DIR_INFORME
                    SubDir = "Informes"
                Case eCodDir.c_DIR_VARIOS
                    SubDir = "Varios"
            End Select

            If Columna <> CEmpresaData.CampoIndex.c_DATOS_PATH Then
                Dir = CEmpresaData.DatosPath(Columna)
                If Dir.Length > 0 Then Return ConSeparador(Dir)
            End If
            Return ConSeparador(CEmpresaData.DatosPath(CEmpresaData.CampoIndex.c_DATOS_PATH)) & SubDir & "\"
        End Function

        Private Shared Function ConSeparador(ByVal Dir As String) As String
            If Dir.EndsWith("\") OrElse Dir.EndsWith("/") Then Return Dir
            Return Dir & "\"
        End Function

        ''' <summary>
        ''' The company's file name: the base name followed by the company code, e.g. "ART" and
        ''' company "01" give "ART01".
        ''' </summary>
        Public Shared Function NombreFichero(ByVal Nombre As String, ByVal b As Boolean) As String
            Return Nombre & CEmpresaData.CodigoEmpresa
        End Function

        ''' <summary>
        ''' True when the company code stands right after the three-letter prefix of the name.
        ''' </summary>
        Public Shared Function EsFicheroDeEmpresa(ByVal NombreFichero As String, ByRef bEsDeEmpresa As Boolean) As IErrorDesc
            Dim Err As New CErrorDesc
            Try
                Dim Codigo As String = CEmpresaData.CodigoEmpresa
                bEsDeEmpresa = NombreFichero.Length >= 3 + Codigo.Length AndAlso _
                    NombreFichero.Substring(3, Codigo.Length) = Codigo
            Catch ex As Exception
                Err.Publish(ex, "CConfigDir::EsFicheroDeEmpresa('" & NombreFichero & "')")
            End Try
            Return Err
        End Function

    End Class

End Namespace
