' Exposes the temporary-files directory, read from the directory configuration, and an
' initialization call whose returned error descriptor the caller checks for IsError.
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Errors

Namespace Intersoft.Database.Tablas.Temporales
Public Class CTablasTemporales

    Public Sub New()
        MyBase.New()
    End Sub

    Public Shared ReadOnly Property Dir() As String
        Get
            Return Preventa.Config.CConfigDir.GetDirectorio(Preventa.Config.CConfigDir.eCodDir.c_DIR_TEMP)
        End Get
    End Property

    Public Shared Function Inicializar() As IErrorDesc

        Dim err As New CErrorDesc

        Try

        Catch ex As Exception

            err.Publish(ex, Nothing)

        End Try

        ' The descriptor is returned whether or not anything was published into it.
        Return err

    End Function

End Class
End Namespace
