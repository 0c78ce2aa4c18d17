''' <summary>
''' Temporizador con su aviso PasoTiempo (la marcación RAS lo declara como tiempo máximo;
''' ningún código lo pone en marcha)
''' </summary>
Public Class CTemporizador
    Public Event PasoTiempo()

    Private m_iMilisegundos As Integer

    Public Sub New(ByVal iMilisegundos As Integer)
        m_iMilisegundos = iMilisegundos
    End Sub
End Class
