Namespace Intersoft.Net.FTP

    ''' <summary>
    ''' Error de una operación de las conexiones FTP
    ''' </summary>
    Public Class SocketError
        Inherits PocketPC.Intersoft.Errors.CErrorDesc

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
