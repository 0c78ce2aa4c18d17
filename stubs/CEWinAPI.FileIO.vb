' Stand-in for the Windows CE coredll file calls (CreateFile, CloseHandle, SetFileTime) that
' CFileReg.SetFecha uses: a handle is a number mapped to the file's path, and the times are set
' through System.IO.
Namespace PocketPC.Intersoft.CEWinAPI
    Public Class FileIO
        Private Shared m_Handles As New Dictionary(Of Integer, String)
        Private Shared m_Siguiente As Integer = 0

        ''' <summary>
        ''' Access, sharing, disposition and flags are ignored in this stub: a missing file always
        ''' gives -1, whereas the real CreateFile can create one when the disposition asks for it.
        ''' </summary>
        Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
            If Not System.IO.File.Exists(lpFileName) Then Return -1
            SyncLock m_Handles
                m_Siguiente += 1
                m_Handles(m_Siguiente) = lpFileName
                Return m_Siguiente
            End SyncLock
        End Function

        Public Shared Function CloseHandle(ByVal hObject As Integer) As Boolean
            SyncLock m_Handles
                Return m_Handles.Remove(hObject)
            End SyncLock
        End Function

        Friend Shared Function Ruta(ByVal hFile As Integer) As String
            SyncLock m_Handles
                If m_Handles.ContainsKey(hFile) Then Return m_Handles(hFile)
            End SyncLock
            Return Nothing
        End Function
    End Class

    Partial Public Class Time
        Public Shared Function SetFileTime(ByVal hFile As Integer, ByRef lpCreationTime As Long, ByRef lpLastAccessTime As Long, ByRef lpLastWriteTime As Long) As Boolean
            Dim strRuta As String = FileIO.Ruta(hFile)
            If strRuta Is Nothing Then Return False
            System.IO.File.SetCreationTime(strRuta, Date.FromFileTime(lpCreationTime))
            System.IO.File.SetLastAccessTime(strRuta, Date.FromFileTime(lpLastAccessTime))
            System.IO.File.SetLastWriteTime(strRuta, Date.FromFileTime(lpLastWriteTime))
            Return True
        End Function
    End Class
End Namespace
