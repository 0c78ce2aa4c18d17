Namespace Intersoft.Net.FTP

''' <summary>
''' Wraps an FTP control connection, inherited from SocketConnection, and opens a separate
''' DataConnection for each transfer or listing. Every public operation exists in two forms: a
''' blocking function that returns a SocketError, and a *WithEvent sub that copies its arguments
''' into fields and runs the same function on a new thread. On that thread the result is reported
''' through FTPError or ComandoFinalizado, so handlers run on the worker thread rather than on the
''' caller's thread.
''' </summary>
Public Class FTPConnection
    Inherits SocketConnection

    Public Enum eTransferType
        e_ASCII = 0
        e_Binary = 1
    End Enum

    'Eventos
    Public Event Debug(ByVal ID As Integer, ByVal Texto As String)
    ''' <summary>
    ''' Raised only by the *WithEvent_Thread procedures, with the SocketError that the blocking
    ''' operation returned.
    ''' </summary>
    Public Event FTPError(ByVal objError As PocketPC.Intersoft.Errors.IErrorDesc)
    ''' <summary>
    ''' Relayed unchanged from the data connection's ListadoFichero event while a directory listing
    ''' is received.
    ''' </summary>
    Public Event ListadoFichero(ByVal objFile As PocketPC.Intersoft.Net.FTP.FTPFile)
    ''' <summary>
    ''' Relayed unchanged from the data connection's BytesTransferidos event during uploads and
    ''' downloads.
    ''' </summary>
    Public Event BytesTransferidos(ByVal NumBytes As Integer, ByVal TotalBytes As Integer)
    ''' <summary>
    ''' Raised when a threaded operation succeeds. The argument is Nothing except for
    ''' GetCurrentDirWithEvent, which passes the directory string.
    ''' </summary>
    Public Event ComandoFinalizado(ByVal objData As Object)

    'Threads
    Protected m_thrFTP As Threading.Thread
    ''' <summary>
    ''' This field and the four after it hold the arguments of the last *WithEvent call until its
    ''' worker thread reads them. A later call overwrites them and replaces m_thrFTP.
    ''' </summary>
    Protected m_strUserName As String
    Protected m_strPassword As String
    Protected m_strLocalFile As String
    Protected m_strRemoteFile As String
    Protected m_strCurDir As String
    ''' <summary>
    ''' Applied to every worker thread that a *WithEvent method starts.
    ''' </summary>
    Protected m_ThreadPriority As Threading.ThreadPriority = Threading.ThreadPriority.Highest

    'Conexion de datos para recepcion de listados y ficheros
    Protected WithEvents m_objDataConn As DataConnection

    ''' <summary>
    ''' Used only as WaitTime before the welcome message is read in WaitForWelcomeMessage.
    ''' </summary>
    Protected m_iRXTimeOut As Integer
    ''' <summary>
    ''' Selects PASV (True) or PORT (False) in UploadFile, DownloadFile and GetDirFiles.
    ''' </summary>
    Protected m_bPassive As Boolean

    'Servidor de la conexion de control, usado tambien para la conexion de datos en modo pasivo
    Private m_strControlHost As String

    ''' <summary>
    ''' Only stores settings. No network traffic happens until Connect. The host is kept separately
    ''' because passive data connections reuse it.
    ''' </summary>
    Public Sub New(ByVal strHost As String, ByVal bPassive As Boolean, ByVal iRXTimeOut As Integer, Optional ByVal iPort As Integer = 21)
        MyBase.New(strHost, iPort)
        m_strControlHost = strHost
        m_bPassive = bPassive
        m_iRXTimeOut = iRXTimeOut
    End Sub

    ''' <summary>
    ''' Returns immediately; the outcome arrives as FTPError or ComandoFinalizado from the worker
    ''' thread.
    ''' </summary>
    Public Sub ConnectWithEvent(ByVal UserName As String, ByVal Password As String)
        m_strUserName = UserName
        m_strPassword = Password
        m_thrFTP = New Threading.Thread(AddressOf Me.ConnectWithEvent_Thread)
        m_thrFTP.Priority = m_ThreadPriority
        m_thrFTP.Start()
    End Sub
    Protected Sub ConnectWithEvent_Thread()
        Dim objError As SocketError = Me.Connect(m_strUserName, m_strPassword)
        If objError.IsError Then
            RaiseEvent FTPError(objError)
        Else
            RaiseEvent ComandoFinalizado(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Opens the socket, reads the greeting, and then sends USER, PASS, SYST, REST 100 and REST 0.
    ''' The first reply that fails stops the sequence, and its SocketError is returned. A server
    ''' that rejects REST therefore makes the whole connect fail.
    ''' </summary>
    Public Function Connect(ByVal UserName As String, ByVal Password As String) As SocketError
        Dim objError As New SocketError
        Try
            'Conectamos
            objError = MyBase.Connect()
            If objError.IsError Then Return objError
            objError = Me.WaitForWelcomeMessage()
            If objError.IsError Then Return objError
            'Enviamos usuario y contraseña
            objError = Me.SendCommand("USER " & UserName)
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al enviar usuario")
            If objError.IsError Then Return objError
            objError = Me.SendCommand("PASS " & Password)
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al enviar contraseña")
            If objError.IsError Then Return objError
            objError = Me.SendCommand("SYST")
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al consultar el sistema")
            If objError.IsError Then Return objError
            ' Ends with REST 0 so that the restart offset is zero again before any later STOR or
            ' RETR.
            objError = Me.SendCommand("REST 100")
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al enviar REST 100")
            If objError.IsError Then Return objError
            objError = Me.SendCommand("REST 0")
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al enviar REST 0")
            If objError.IsError Then Return objError
        Catch ex As Exception
            ' Exceptions thrown by WaitForOKResponse are already published there. This catch only
            ' covers faults raised directly in this method.
            objError.Publish(ex)
        End Try
        Return objError
    End Function

    Public Sub DisconnectWithEvent()
        m_thrFTP = New Threading.Thread(AddressOf Me.DisconnectWithEvent_Thread)
        m_thrFTP.Priority = m_ThreadPriority
        m_thrFTP.Start()
    End Sub
    Protected Sub DisconnectWithEvent_Thread()
        Dim objError As SocketError = Me.Disconnect()
        If objError.IsError Then
            RaiseEvent FTPError(objError)
        Else
            RaiseEvent ComandoFinalizado(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Disposes any open data connection first. The results of QUIT and its reply are ignored, so
    ''' only the base Disconnect result is returned.
    ''' </summary>
    Public Function Disconnect() As SocketError
        If m_objDataConn IsNot Nothing Then
            m_objDataConn.Dispose()
            m_objDataConn = Nothing
        End If
        Me.SendCommand("QUIT")
        Me.WaitForOKResponse("Al terminar sesion")
        Return MyBase.Disconnect()
    End Function

    Public Sub UploadFileWithEvent(ByRef localFile As String, ByVal remoteFile As String)
        Me.m_strLocalFile = localFile
        Me.m_strRemoteFile = remoteFile
        Me.m_thrFTP = New Threading.Thread(AddressOf Me.UploadFileWithEvent_Thread)
        Me.m_thrFTP.Priority = m_ThreadPriority
        Me.m_thrFTP.Start()
    End Sub
    Protected Sub UploadFileWithEvent_Thread()
        Dim objError As SocketError = Me.UploadFile(Me.m_strLocalFile, Me.m_strRemoteFile)
        If objError.IsError Then
            RaiseEvent FTPError(objError)
        Else
            RaiseEvent ComandoFinalizado(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Sequence: TYPE I, data connection (active or passive), STOR, file bytes, close the data
    ''' connection, final reply. Every early Return still passes through the Finally, which disposes
    ''' the data connection.
    ''' </summary>
    Public Function UploadFile(ByRef localFile As String, ByVal remoteFile As String) As SocketError
        Dim objError As New SocketError
        Try
            'Establecemos el tipo de transferencia
            objError = Me.SendCommand("TYPE I")
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al especificar el tipo de transferencia")
            If objError.IsError Then Return objError
            'Creamos la conexión de datos para escuchar los datos
            Me.m_objDataConn = New DataConnection
            Dim iPort As Integer
            Dim strHost As String
            If Not m_bPassive Then
                'Conectamos el socket de escucha de datos
                objError = Me.m_objDataConn.Connect()
                If objError.IsError Then Return objError
                Dim objEndPoint As System.Net.IPEndPoint = Me.m_objDataConn.LocalEndPoint
                strHost = objEndPoint.Address.ToString.Replace(".", ",") & "," & CInt(Math.Floor(objEndPoint.Port / 256)).ToString & "," & (objEndPoint.Port Mod 256).ToString
                'Especificamos el puerto en el que el servidor se conectara para recoger los datos
                objError = Me.SendCommand("PORT " & strHost)
                If objError.IsError Then Return objError
                objError = Me.WaitForOKResponse("Al enviar el puerto de escucha")
                If objError.IsError Then Return objError
            Else
                'Modo pasivo
                objError = Me.SendCommand("PASV")
                If objError.IsError Then Return objError
                ' Reads the 227 reply. The host always comes back as the control host, and the
                ' port is computed from the last two numbers of the reply.
                objError = Me.WaitPassiveSettings(strHost, iPort)
                If objError.IsError Then Return objError
                objError = Me.m_objDataConn.Connect(strHost, iPort)
                If objError.IsError Then Return objError
            End If
            'Enviamos la instruccion del nombre del fichero
            objError = Me.SendCommand("STOR " & remoteFile)
            If objError.IsError Then Return objError
            ' This expects the preliminary reply to STOR. The data is sent only after the server
            ' has accepted the file name.
            objError = Me.WaitForOKResponse("Al enviar fichero")
            If objError.IsError Then Return objError
            'Enviamos el fichero
            objError = Me.m_objDataConn.SendFileToSocket(localFile)
            If objError.IsError Then Return objError
            'Cerramos la conexion de datos
            If Me.m_objDataConn IsNot Nothing Then
                Me.m_objDataConn.Dispose()
                Me.m_objDataConn = Nothing
            End If
            'Esperamos respuesta
            Dim objResp() As FTPResponse
            objError = Me.WaitForResponse(objResp)
            If objError.IsError Then Return objError
            Dim objFTPError As FTPResponse
            If Not Me.IsResponseOK(objResp, objFTPError) Then
                ' A 426 reply is tolerated here, so the upload still counts as successful. Any
                ' other failing code is turned into an exception that carries the server message.
                If objFTPError.Codigo <> 426 Then 'Esperado, algunas veces aparece en el proceso de subida
                    Dim strError As String = ""
                    If objFTPError IsNot Nothing Then
                        strError = vbCrLf & objFTPError.Mensaje
                    End If
                    strError = "Al esperar fin de transferencia" & strError
                    Throw New System.Exception(strError)
                End If
            End If
        Catch ex As Exception
            objError.Publish(ex)
        Finally
            'Cerramos la conexión de datos
            If Me.m_objDataConn IsNot Nothing Then
                Me.m_objDataConn.Dispose()
                Me.m_objDataConn = Nothing
            End If
        End Try
        Return objError
    End Function

    Public Sub DownloadFileWithEvent(ByVal remoteFile As String, ByVal localFile As String)
        Me.m_strLocalFile = localFile
        Me.m_strRemoteFile = remoteFile
        Me.m_thrFTP = New Threading.Thread(AddressOf Me.DownloadFileWithEvent_Thread)
        Me.m_thrFTP.Priority = m_ThreadPriority
        Me.m_thrFTP.Start()
    End Sub
    Protected Sub DownloadFileWithEvent_Thread()
        Dim objError As SocketError = Me.DownloadFile(Me.m_strRemoteFile, Me.m_strLocalFile)
        If objError.IsError Then
            RaiseEvent FTPError(objError)
        Else
            RaiseEvent ComandoFinalizado(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Same data-connection setup as UploadFile. RETR's preliminary reply supplies the expected
    ''' size, which is passed to ReceiveFileFromSocket before the end of the transfer is awaited.
    ''' </summary>
    Public Function DownloadFile(ByVal remoteFile As String, ByVal localFile As String) As SocketError
        Dim objError As New SocketError
        Try
            'Establecemos el tipo de transferencia
            objError = Me.SendCommand("TYPE I")
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al establecer el tipo de transferencia")
            If objError.IsError Then Return objError
            'Creamos la conexión de datos para escuchar los datos
            Me.m_objDataConn = New DataConnection
            Dim iPort As Integer
            Dim iFileSize As Integer
            Dim strHost As String
            If Not m_bPassive Then
                'Conectamos el socket de escucha de datos
                objError = Me.m_objDataConn.Connect()
                If objError.IsError Then Return objError
                Dim objEndPoint As System.Net.IPEndPoint = Me.m_objDataConn.LocalEndPoint
                strHost = objEndPoint.Address.ToString.Replace(".", ",") & "," & CInt(Math.Floor(objEndPoint.Port / 256)).ToString & "," & (objEndPoint.Port Mod 256).ToString
                'Especificamos el puerto en el que se recibiran los datos
                objError = Me.SendCommand("PORT " & strHost)
                If objError.IsError Then Return objError
                objError = Me.WaitForOKResponse("Al enviar el puerto de escucha")
                If objError.IsError Then Return objError
            Else
                'Modo pasivo
                objError = Me.SendCommand("PASV")
                If objError.IsError Then Return objError
                objError = Me.WaitPassiveSettings(strHost, iPort)
                If objError.IsError Then Return objError
                objError = Me.m_objDataConn.Connect(strHost, iPort)
                If objError.IsError Then Return objError
            End If

            'Esperamos el tamaño del fichero y lo aprovechamos para mantener la conexión con el servidor.
            objError = Me.SendCommand("RETR " & remoteFile)
            If objError.IsError Then Return objError
            ' If the 150 reply has no "(N bytes)" part, iFileSize stays 0 and the receive is
            ' called with that value.
            objError = Me.WaitFileSize(iFileSize)
            If objError.IsError Then Return objError
            'Iniciamos la recepcion del fichero
            objError = Me.m_objDataConn.ReceiveFileFromSocket(localFile, iFileSize)
            If objError.IsError Then Return objError
            ' Returns at once if the 226 or 250 reply arrived in the same read as the 150 reply;
            ' otherwise it reads once more.
            objError = Me.WaitForTransferEnd("Al recibir un fichero")
            If objError.IsError Then Return objError

            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        Finally
            'Cerramos la conexión de datos
            If Me.m_objDataConn IsNot Nothing Then
                Me.m_objDataConn.Dispose()
                Me.m_objDataConn = Nothing
            End If
        End Try
    End Function

    Public Sub GetDirFilesWithEvent(ByRef CurDir As String)
        Me.m_strCurDir = CurDir
        Me.m_thrFTP = New Threading.Thread(AddressOf Me.GetDirFilesWithEvent_Thread)
        Me.m_thrFTP.Priority = m_ThreadPriority
        Me.m_thrFTP.Start()
    End Sub
    ''' <summary>
    ''' The filled array is dropped. Listing entries reach listeners only through the relayed
    ''' ListadoFichero events.
    ''' </summary>
    Protected Sub GetDirFilesWithEvent_Thread()
        Dim objItems() As FTPFile
        Dim objError As SocketError = Me.GetDirFiles(Me.m_strCurDir, objItems)
        If objError.IsError Then
            RaiseEvent FTPError(objError)
        Else
            RaiseEvent ComandoFinalizado(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Sends PWD first so that CurDir holds the server's working directory, and that directory is
    ''' handed to ReceiveDirList. The listing then uses TYPE A and the same active or passive
    ''' data-connection setup as the file transfers.
    ''' </summary>
    Public Function GetDirFiles(ByRef CurDir As String, ByRef objItems() As FTPFile) As SocketError
        Dim objError As New SocketError
        Try
            'Obtenemos el directorio de trabajo
            objError = Me.GetCurrentDir(CurDir)
            If objError.IsError Then Return objError
            'Establecemos el tipo de transferencia
            objError = Me.SendCommand("TYPE A")
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al establecer el tipo de transferencia")
            If objError.IsError Then Return objError
            'Creamos la conexión de datos para escuchar los datos
            Me.m_objDataConn = New DataConnection
            Dim iPort As Integer
            Dim strHost As String
            If Not m_bPassive Then
                'Conectamos el socket de escucha de datos
                objError = Me.m_objDataConn.Connect()
                If objError.IsError Then Return objError
                Dim objEndPoint As System.Net.IPEndPoint = Me.m_objDataConn.LocalEndPoint
                strHost = objEndPoint.Address.ToString.Replace(".", ",") & "," & CInt(Math.Floor(objEndPoint.Port / 256)).ToString & "," & (objEndPoint.Port Mod 256).ToString
                'Especificamos el puerto en el que se recibiran los datos
                objError = Me.SendCommand("PORT " & strHost)
                If objError.IsError Then Return objError
                objError = Me.WaitForOKResponse("Al especificar el puerto de escucha")
                If objError.IsError Then Return objError
            Else
                objError = Me.SendCommand("PASV")
                If objError.MsgBoxError Then Return objError
                objError = Me.WaitPassiveSettings(strHost, iPort)
                If objError.IsError Then Return objError
                objError = Me.m_objDataConn.Connect(strHost, iPort)
                If objError.IsError Then Return objError
            End If
            'Hacemos el listado del directorio de trabajo
            objError = Me.SendCommand("LIST")
            If objError.IsError Then Return objError
            ' The preliminary reply to LIST must succeed before any listing data is read from the
            ' data connection.
            objError = Me.WaitForOKResponse("Al listar el directorio")
            If objError.IsError Then Return objError
            'Iniciamos la recepcion de datos y su tratamiento.
            objError = Me.m_objDataConn.ReceiveDirList(CurDir, objItems)
            If objError.IsError Then Return objError
            ' Like DownloadFile, this skips the extra read when the final 226 or 250 reply came
            ' with the earlier reply batch.
            objError = Me.WaitForTransferEnd("Al listar el directorio")
            If objError.IsError Then Return objError

            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        Finally
            'Cerramos la conexion de datos
            If Me.m_objDataConn IsNot Nothing Then
                Me.m_objDataConn.Dispose()
                Me.m_objDataConn = Nothing
            End If
        End Try
    End Function

    Public Sub GetCurrentDirWithEvent()
        Me.m_thrFTP = New Threading.Thread(AddressOf Me.GetCurrentDirWithEvent_Thread)
        Me.m_thrFTP.Priority = m_ThreadPriority
        Me.m_thrFTP.Start()
    End Sub
    Protected Sub GetCurrentDirWithEvent_Thread()
        Dim CurDir As String
        Dim objError As SocketError = Me.GetCurrentDir(CurDir)
        If objError.IsError Then
            RaiseEvent FTPError(objError)
        Else
            RaiseEvent ComandoFinalizado(CurDir)
        End If
    End Sub
    ''' <summary>
    ''' CurDir is set to "" before the replies are parsed. If no 257 line is present, it stays empty
    ''' and the call still succeeds. When several 257 lines are present, the last one wins.
    ''' </summary>
    Public Function GetCurrentDir(ByRef CurDir As String) As SocketError
        Dim objError As New SocketError
        Try
            'Obtenemos el directorio de trabajo
            objError = Me.SendCommand("PWD")
            If objError.IsError Then Return objError
            Dim objResp() As FTPResponse
            objError = Me.WaitForResponse(objResp)
            If objError.IsError Then Return objError
            Dim objFTPError As FTPResponse
            If Not Me.IsResponseOK(objResp, objFTPError) Then
                Dim strError As String = ""
                If objFTPError IsNot Nothing Then
                    strError = vbCrLf & objFTPError.Mensaje
                End If
                strError = "ERROR: Al obtener el directorio actual" & strError
                Throw New System.Exception(strError)
            End If
            CurDir = ""
            For Each objFTPResp As FTPResponse In objResp
                If objFTPResp.Codigo = "257" Then
                    Dim strTemp As String = objFTPResp.Mensaje
                    ' Takes the text between the first pair of double quotes. For example, a
                    ' message that contains "/pub" between quotes gives /pub.
                    Dim iPos As Integer = strTemp.IndexOf("""")
                    Dim iPos2 As Integer
                    If iPos >= 0 Then
                        iPos2 = strTemp.IndexOf("""", iPos + 1)
                        If iPos2 >= 0 Then
                            CurDir = strTemp.Substring(iPos + 1, iPos2 - iPos - 1)
                        Else
                            ' If the closing quote is missing, or there are no quotes at all, the
                            ' first four characters of the message are skipped instead.
                            CurDir = strTemp.Substring(4)
                        End If
                    Else
                        CurDir = strTemp.Substring(4)
                    End If
                End If
            Next
        Catch ex As Exception
            objError.Publish(ex)
        End Try
        Return objError
    End Function

    Public Sub SetCurrentDirWithEvent(ByVal CurDir As String)
        Me.m_strCurDir = CurDir
        Me.m_thrFTP = New Threading.Thread(AddressOf Me.SetCurrentDirWithEvent_Thread)
        Me.m_thrFTP.Priority = m_ThreadPriority
        Me.m_thrFTP.Start()
    End Sub
    Protected Sub SetCurrentDirWithEvent_Thread()
        Dim objError As SocketError = Me.SetCurrentDir(Me.m_strCurDir)
        If objError.IsError Then
            RaiseEvent FTPError(objError)
        Else
            RaiseEvent ComandoFinalizado(Nothing)
        End If
    End Sub
    Public Function SetCurrentDir(ByVal CurDir As String) As SocketError
        Dim objError As New SocketError
        Try
            'Establecemos el directorio de trabajo
            objError = Me.SendCommand("CWD " & CurDir)
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al establecer el directorio de trabajo")
            If objError.IsError Then Return objError
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function

    ''' <summary>
    ''' bDirectory chooses RMD over DELE. Either way one OK reply is required, and a failure is
    ''' reported with the text "Al borrar".
    ''' </summary>
    Public Function Delete(ByVal FileTitle As String, Optional ByVal bDirectory As Boolean = False) As SocketError
        Dim objError As New SocketError
        Try
            'Enviamos el comando de borrado
            If Not bDirectory Then
                objError = Me.SendCommand("DELE " & FileTitle)
            Else
                objError = Me.SendCommand("RMD " & FileTitle)
            End If
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al borrar")
            If objError.IsError Then Return objError
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function

    ''' <summary>
    ''' A single MKD followed by one OK check. The new directory is not entered.
    ''' </summary>
    Public Function CreateDir(ByVal NewDir As String) As SocketError
        Dim objError As New SocketError
        Try
            objError = Me.SendCommand("MKD " & NewDir)
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al crear el directorio")
            If objError.IsError Then Return objError
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function

    ''' <summary>
    ''' CDUP changes the server's working directory only; no local state tracks the current
    ''' directory.
    ''' </summary>
    Public Function GotoParentDir() As SocketError
        Dim objError As New SocketError
        Try
            'Enviamos el comando de cambio de directorio
            objError = Me.SendCommand("CDUP")
            If objError.IsError Then Return objError
            objError = Me.WaitForOKResponse("Al moverse al directorio padre")
            If objError.IsError Then Return objError
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function

    ''' <summary>
    ''' Raises Debug with ID 0 for each outgoing command. The CR LF terminator is appended before
    ''' encoding.
    ''' </summary>
    Protected Overridable Function SendCommand(ByVal Command As String) As SocketError
        Dim objError As New SocketError
        Try
            Dim arrSend() As Byte
            Dim iBytesSent As Integer
            RaiseEvent Debug(0, Command)
            ' ISO-8859-1 maps each character to one byte, so file names are sent with the same
            ' bytes the listing delivered them in.
            arrSend = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(Command & vbCrLf) 'Los nombres, con los mismos bytes del listado
            Dim iTotalSent As Integer = 0
            Do 'Enviamos el comando
                objError = Me.SendToSocket(arrSend, iBytesSent)
                If objError.IsError Then Return objError
                iTotalSent += iBytesSent
            Loop While iTotalSent < Command.Length
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
        Return objError
    End Function

    ''' <summary>
    ''' Reads one batch of replies and throws, with cadError followed by the server message, if any
    ''' line in the batch is an error. The catch below turns that exception into the returned
    ''' SocketError.
    ''' </summary>
    Protected Overridable Function WaitForOKResponse(ByVal cadError As String) As SocketError
        Dim objError As New SocketError
        Try
            Dim objResp() As FTPResponse
            objError = Me.WaitForResponse(objResp)
            If objError.IsError Then Return objError
            Dim objFTPError As FTPResponse
            If Not Me.IsResponseOK(objResp, objFTPError) Then
                Dim strError As String = ""
                If objFTPError IsNot Nothing Then
                    strError = vbCrLf & objFTPError.Mensaje
                End If
                strError = cadError & strError
                Throw New System.Exception(strError)
            End If
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function

    ''' <summary>
    ''' Sets the socket wait time from the configured receive timeout, then reads the greeting once.
    ''' A reply whose first character is 4 or 5 is treated as a refusal. An empty reply makes
    ''' Substring throw, and that exception is published as the error.
    ''' </summary>
    Protected Overridable Function WaitForWelcomeMessage() As SocketError
        Dim objError As New SocketError
        Try
            Dim arrbReceived(1024) As Byte
            Dim iBytesReceived As Integer
            Dim strReceived As String
            Me.WaitTime = m_iRXTimeOut
            objError = Me.ReceiveFromSocket(arrbReceived, iBytesReceived)
            If objError.IsError Then Return objError
            strReceived = System.Text.Encoding.ASCII.GetString(arrbReceived, 0, iBytesReceived)
            strReceived = strReceived.Trim
            RaiseEvent Debug(1, strReceived)
            If strReceived.Substring(0, 1) = "4" Or strReceived.Substring(0, 1) = "5" Then
                Throw New System.Exception("Imposible acceder al servidor FTP")
            End If
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function

    ''' <summary>
    ''' Performs a single receive of up to 1025 bytes. The text is split on LF, and every non-empty
    ''' trimmed line becomes one FTPResponse. A multi-line reply spread over several reads is
    ''' therefore only partly captured.
    ''' </summary>
    Protected Overridable Function WaitForResponse(ByRef objResp() As FTPResponse) As SocketError
        Dim objError As New SocketError
        Try
            Dim arrbReceived(1024) As Byte
            Dim iBytesReceived As Integer
            Dim strReceived As String
            objError = Me.ReceiveFromSocket(arrbReceived, iBytesReceived)
            If objError.IsError Then Return objError
            strReceived = System.Text.Encoding.ASCII.GetString(arrbReceived, 0, iBytesReceived)
            RaiseEvent Debug(1, strReceived)
            Dim i As Integer
            Dim strLines() As String = strReceived.Split(ControlChars.Lf)
            Dim iNumLines As Integer = 0
            For Each strReceived In strLines
                strReceived = strReceived.Trim
                If strReceived <> "" AndAlso strReceived.Length > 0 Then
                    iNumLines = iNumLines + 1
                End If
            Next
            ' The first pass counts the non-empty lines so the array can be sized exactly. If
            ' there are none, the bounds are 0 To -1, which gives an empty array.
            ReDim objResp(0 To iNumLines - 1)
            i = 0
            For Each strReceived In strLines
                strReceived = strReceived.Trim
                If strReceived <> "" AndAlso strReceived.Length > 0 Then
                    objResp(i) = New FTPResponse(strReceived)
                    i = i + 1
                End If
            Next
            ' The batch is remembered so that WaitForTransferEnd can check whether the final reply
            ' has already been read.
            m_objUltimaResp = objResp
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function
    'Espera el fin de transferencia (226/250) si no llegó ya junto al 150
    Protected m_objUltimaResp() As FTPResponse
    ''' <summary>
    ''' Looks only at the most recent batch received by any WaitForResponse call, so it must follow
    ''' the read of the transfer's preliminary reply with no other command in between.
    ''' </summary>
    Protected Function WaitForTransferEnd(ByVal cadError As String) As SocketError
        For Each objResp As FTPResponse In m_objUltimaResp
            If objResp.Codigo = "226" Or objResp.Codigo = "250" Then Return New SocketError
        Next
        Return Me.WaitForOKResponse(cadError)
    End Function
    ''' <summary>
    ''' Lines with an empty code are ignored. The first line that FTPResponse marks as an error is
    ''' returned through objFTPError, and the result is False. An empty array counts as OK, while
    ''' Nothing returns False with objFTPError left as Nothing.
    ''' </summary>
    Protected Function IsResponseOK(ByVal objResp() As FTPResponse, ByRef objFTPError As FTPResponse) As Boolean
        Try
            If objResp IsNot Nothing Then
                Dim objResp2 As FTPResponse
                For Each objResp2 In objResp
                    If Len(objResp2.Codigo) > 0 Then
                        If objResp2.IsError = True Then
                            objFTPError = objResp2
                            Return False
                        End If
                    End If
                Next
                Return True
            Else
                objFTPError = Nothing
                Return False
            End If
        Catch ex As Exception
            Exit Try
        End Try
    End Function

    ''' <summary>
    ''' On a 227 reply, the host numbers inside the parentheses are ignored. For example,
    ''' (10,0,0,5,19,137) gives port 19*256 + 137 = 5001, and the host is taken from the control
    ''' connection.
    ''' </summary>
    Protected Overridable Function WaitPassiveSettings(ByRef strHost As String, ByRef iPort As Integer) As SocketError
        Dim objError As New SocketError
        Try
            Dim objResp() As FTPResponse
            objError = Me.WaitForResponse(objResp)
            If objError.IsError Then Return objError
            Dim objFTPError As FTPResponse
            If Not Me.IsResponseOK(objResp, objFTPError) Then
                Dim strError As String = ""
                If objFTPError IsNot Nothing Then
                    strError = vbCrLf & objFTPError.Mensaje
                End If
                strError = "ERROR: Al establecer el modo pasivo" & strError
                Throw New System.Exception(strError)
            End If
            For Each objFTPResp As FTPResponse In objResp
                Dim strTemp As String = objFTPResp.Mensaje
                If objFTPResp.Codigo = "227" Then
                    Dim iPos As Integer = strTemp.IndexOf("(")
                    Dim iPos2 As Integer = strTemp.IndexOf(")", iPos + 1)
                    Dim strPort() As String = strTemp.Substring(iPos + 1, iPos2 - iPos - 1).Split(","c)
                    'La conexion de datos se establece siempre con el mismo servidor de la conexion de control
                    strHost = m_strControlHost
                    iPort = (System.Int32.Parse(strPort(4)) * 256) + System.Int32.Parse(strPort(5))
                End If
            Next
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function

    ''' <summary>
    ''' Parses the size from the 150 reply. For example, "(1234 bytes)" becomes "1234 bytes", digits
    ''' are read up to the space at index 4, and the result is 1234. If no digits are found,
    ''' FileSize is left unchanged.
    ''' </summary>
    Protected Overridable Function WaitFileSize(ByRef FileSize As Long) As SocketError
        Dim objError As New SocketError
        Try
            Dim objResp() As FTPResponse
            objError = Me.WaitForResponse(objResp)
            If objError.IsError Then Return objError
            Dim objFTPError As FTPResponse
            If Not Me.IsResponseOK(objResp, objFTPError) Then
                Dim strError As String = ""
                If objFTPError IsNot Nothing Then
                    strError = vbCrLf & objFTPError.Mensaje
                End If
                strError = "ERROR: Al recibir un fichero " & strError
                Throw New System.Exception(strError)
            End If
            For Each objFTPResp As FTPResponse In objResp
                Dim strTemp As String = objFTPResp.Mensaje
                If objFTPResp.Codigo = "150" Then
                    Dim iPos As Integer = strTemp.IndexOf("(")
                    Dim iPos2 As Integer = strTemp.IndexOf(")", iPos + 1)
                    ' When there is no "(" (iPos = -1), iPos2 becomes 0 and the substring is (0,
                    ' 0). When there is no ")", the substring is (iPos+1, 0). Either way the text
                    ' is empty and no size is set.
                    If iPos < 0 Or iPos2 < 0 Then iPos2 = iPos + 1 'Sin "(N bytes)": tamaño desconocido
                    strTemp = strTemp.Substring(iPos + 1, iPos2 - iPos - 1)
                    Dim i As Integer
                    For i = 0 To strTemp.Length - 1
                        If Not Char.IsDigit(strTemp.Chars(i)) Then
                            Exit For
                        End If
                    Next
                    strTemp = strTemp.Substring(0, i).Trim
                    If strTemp.Length > 0 Then
                        FileSize = Convert.ToInt32(strTemp)
                    End If
                End If
            Next
            Return objError
        Catch ex As Exception
            objError.Publish(ex)
            Return objError
        End Try
    End Function

    ''' <summary>
    ''' Forwards the data connection's progress so that callers only need to handle events of this
    ''' class.
    ''' </summary>
    Private Sub m_objDataConn_BytesTransferidos(ByVal NumBytes As Integer, ByVal TotalBytes As Integer) Handles m_objDataConn.BytesTransferidos
        RaiseEvent BytesTransferidos(NumBytes, TotalBytes)
    End Sub

    Private Sub m_objDataConn_ListadoFichero(ByVal objFile As FTPFile) Handles m_objDataConn.ListadoFichero
        RaiseEvent ListadoFichero(objFile)
    End Sub

    ''' <summary>
    ''' Disposing runs the full Disconnect, including sending QUIT and reading its reply over the
    ''' control connection.
    ''' </summary>
    Public Overrides Sub Dispose()
        Me.Disconnect()
    End Sub
End Class

End Namespace
