Imports System.Net
Imports System.Net.Sockets

Namespace Intersoft.Net.FTP

    ''' <summary>
    ''' Conexión TCP sobre la que trabajan la conexión de control y la de datos del FTP
    ''' </summary>
    Public Class SocketConnection

        Protected m_strHost As String
        Protected m_iPort As Integer
        Protected m_clientSocket As Socket
        ''' <summary>
        ''' Starts at 0 and is copied into the socket's ReceiveTimeout before every receive, so a
        ''' change takes effect on the next ReceiveFromSocket call.
        ''' </summary>
        Protected m_iWaitTime As Integer

        Public Sub New(ByVal strHost As String, ByVal iPort As Integer)
            m_strHost = strHost
            m_iPort = iPort
            ' An IPv4 TCP socket is created here but not connected; Connect must run before
            ' sending or receiving. A closed socket cannot connect again, so after Disconnect or
            ' Dispose a new instance is needed.
            m_clientSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        End Sub

        ''' <summary>
        ''' Tiempo máximo de espera de una recepción, en milisegundos (0 = sin límite)
        ''' </summary>
        Public Property WaitTime() As Integer
            Get
                Return m_iWaitTime
            End Get
            Set(ByVal Value As Integer)
                m_iWaitTime = Value
            End Set
        End Property

        Public ReadOnly Property LocalEndPoint() As IPEndPoint
            Get
                ' Gives the local address and port chosen when the socket connected; it is Nothing
                ' while the socket is neither bound nor connected.
                Return CType(m_clientSocket.LocalEndPoint, IPEndPoint)
            End Get
        End Property

        ''' <summary>
        ''' Exceptions never escape: a failure to resolve the host or to connect is stored in the
        ''' returned SocketError, whose IsError tells the caller to stop.
        ''' </summary>
        Public Function Connect() As SocketError
            Dim Err As New SocketError
            Try
                m_clientSocket.Connect(m_strHost, m_iPort)
            Catch ex As Exception
                Err.Publish(ex, "SocketConnection::Connect")
            End Try
            Return Err
        End Function

        Public Function Disconnect() As SocketError
            Dim Err As New SocketError
            Try
                ' Shutdown is only valid on a connected socket, so it is skipped otherwise; Close
                ' runs either way and releases the handle.
                If m_clientSocket.Connected Then m_clientSocket.Shutdown(SocketShutdown.Both)
                m_clientSocket.Close()
            Catch ex As Exception
                Err.Publish(ex, "SocketConnection::Disconnect")
            End Try
            Return Err
        End Function

        Public Function SendToSocket(ByVal arr() As Byte, ByRef iBytesSent As Integer) As SocketError
            Dim Err As New SocketError
            Try
                ' On failure iBytesSent keeps the value the caller passed in, so it is meaningful
                ' only when the returned error is empty.
                iBytesSent = m_clientSocket.Send(arr)
            Catch ex As Exception
                Err.Publish(ex, "SocketConnection::SendToSocket")
            End Try
            Return Err
        End Function

        Public Function ReceiveFromSocket(ByVal arr() As Byte, ByRef iBytesReceived As Integer) As SocketError
            Dim Err As New SocketError
            Try
                m_clientSocket.ReceiveTimeout = m_iWaitTime
                ' Receive fills arr from index 0 and returns how many bytes arrived, at most
                ' arr.Length; 0 means the peer closed the connection. A timeout raises an
                ' exception, which comes back as an error.
                iBytesReceived = m_clientSocket.Receive(arr)
            Catch ex As Exception
                Err.Publish(ex, "SocketConnection::ReceiveFromSocket")
            End Try
            Return Err
        End Function

        Public Overridable Sub Dispose()
            Try
                ' Failures on close are swallowed, so Dispose may follow Disconnect without
                ' raising.
                m_clientSocket.Close()
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
