Namespace Intersoft.Net.FTP

    ''' <summary>
    ''' Una línea de respuesta del servidor FTP: "ddd texto"
    ''' </summary>
    Public Class FTPResponse

        Private m_strCodigo As String
        Private m_strMensaje As String

        Public Sub New(ByVal strLinea As String)
            m_strMensaje = strLinea
            If strLinea.Length >= 3 AndAlso IsNumeric(strLinea.Substring(0, 3)) Then
                m_strCodigo = strLinea.Substring(0, 3)
            Else
                m_strCodigo = ""
            End If
        End Sub

        ''' <summary>Los tres dígitos del código, o "" en una línea de continuación</summary>
        Public ReadOnly Property Codigo() As String
            Get
                Return m_strCodigo
            End Get
        End Property

        ''' <summary>La línea entera, código incluido</summary>
        Public ReadOnly Property Mensaje() As String
            Get
                Return m_strMensaje
            End Get
        End Property

        ''' <summary>Respuestas 4xx y 5xx</summary>
        Public ReadOnly Property IsError() As Boolean
            Get
                Return m_strCodigo.StartsWith("4") Or m_strCodigo.StartsWith("5")
            End Get
        End Property

    End Class

End Namespace
