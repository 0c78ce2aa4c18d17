Imports System.Diagnostics

''' <summary>
''' The central server for the transfer tests: Debian's vsftpd on 127.0.0.1 port 2121,
''' anonymous with upload, run in the foreground with its own configuration in a temp folder.
''' Its root (Raiz) is not writable; the folder Carpeta ("upload") is.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    Public Const Puerto As Integer = 2121
    Public ReadOnly Raiz As String
    Public ReadOnly Carpeta As String
    Private m_Proceso As Process
    Private m_Temp As String

    Public Sub New()
        ' Each server gets its own GUID folder, so configuration and served files never collide
        ' between tests.
        m_Temp = Path.Combine(Path.GetTempPath(), "ftp" & Guid.NewGuid().ToString("N"))
        Raiz = Path.Combine(m_Temp, "root")
        Carpeta = Path.Combine(Raiz, "upload")
        Directory.CreateDirectory(Carpeta)
        ' The root is made read-only and only the upload folder writable, so uploads can land only
        ' in Carpeta; the server rows used by the tests therefore name "upload" as their folder.
        Chmod("755", m_Temp)
        Chmod("555", Raiz)
        Chmod("777", Carpeta)
        ' The configuration's secure_chroot_dir names this path, so the folder must exist before
        ' the server starts.
        Directory.CreateDirectory("/var/run/vsftpd/empty")
        Dim strConf As String = Path.Combine(m_Temp, "vsftpd.conf")
        ' The lines are joined with LF, and the final empty string gives the file a closing
        ' newline.
        File.WriteAllText(strConf, String.Join(vbLf, {
            "listen=YES", "listen_address=127.0.0.1", "listen_port=" & Puerto, "background=NO",
            "seccomp_sandbox=NO", "anonymous_enable=YES", "local_enable=NO", "no_anon_password=YES",
            "write_enable=YES", "anon_upload_enable=YES", "anon_mkdir_write_enable=YES",
            "anon_other_write_enable=YES", "anon_umask=022", "anon_root=" & Raiz,
            "pasv_enable=YES", "pasv_address=127.0.0.1", "secure_chroot_dir=/var/run/vsftpd/empty",
            "xferlog_enable=NO", ""}))
        ' With background=NO the server stays in the started process, so Kill in Dispose is enough
        ' to stop it.
        m_Proceso = Process.Start(New ProcessStartInfo("/usr/sbin/vsftpd", strConf) With {.UseShellExecute = False})
        ' Wait until it accepts connections
        For i As Integer = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", Puerto)
                    Return
                End Using
            Catch ex As Exception
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New Exception("vsftpd did not start")
    End Sub

    Private Shared Sub Chmod(ByVal modo As String, ByVal ruta As String)
        ' The call waits for chmod to finish, so the permissions are in place before the server
        ' reads its root.
        Process.Start("chmod", modo & " " & ruta).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill runs only if the process is still running, and WaitForExit makes sure port 2121 is
        ' released before another test starts a server.
        If Not m_Proceso.HasExited Then m_Proceso.Kill()
        m_Proceso.WaitForExit()
        ' A failed deletion is ignored, so cleanup never turns a passing test into a failure.
        Try
            Directory.Delete(m_Temp, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
