' Stand-in for the device's native dial-up (RAS) library that CRASCom calls as
' IntersoftAPI.InterRAS. The phonebook is a plain text file beside the program, rasphone.txt:
' one entry a line, its fields separated by a Tab:
'   name  user  password  domain  country code  phone  area code  device  reserved
' "Dialling" an entry only records it as connected; nothing is dialled on this machine.
' Results follow the native library: 0 or a positive handle is success, an error is the RAS
' code negated (623 = ERROR_CANNOT_FIND_PHONEBOOK_ENTRY, 606 = ERROR_PORT_NOT_CONNECTED).
' Lists are written into the caller's buffer as UTF-16 text ending in a NUL: the entry names
' and the devices separated by "\", the connections by "/".

Namespace IntersoftAPI

    Public Class InterRAS
        Private Const ERROR_PORT_NOT_CONNECTED As Integer = 606
        Private Const ERROR_CANNOT_FIND_PHONEBOOK_ENTRY As Integer = 623

        Private Shared ReadOnly m_Lock As New Object
        Private Shared m_Conexiones As New Dictionary(Of Integer, String)
        Private Shared m_UltimoHandle As Integer = 0

        Private Shared ReadOnly Property Agenda() As String
            Get
                Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rasphone.txt")
            End Get
        End Property

        Private Shared Function LeerEntradas() As List(Of String())
            Dim entradas As New List(Of String())
            If IO.File.Exists(Agenda) Then
                For Each linea As String In IO.File.ReadAllLines(Agenda)
                    If linea.Length > 0 Then entradas.Add(linea.Split(ControlChars.Tab))
                Next
            End If
            Return entradas
        End Function

        Private Shared Sub EscribirEntradas(ByVal entradas As List(Of String()))
            Dim lineas As New List(Of String)
            For Each e As String() In entradas
                lineas.Add(String.Join(ControlChars.Tab, e))
            Next
            IO.File.WriteAllLines(Agenda, lineas.ToArray())
        End Sub

        Private Shared Function Buscar(ByVal entradas As List(Of String()), ByVal strEntry As String) As Integer
            For i As Integer = 0 To entradas.Count - 1
                If entradas(i)(0) = strEntry Then Return i
            Next
            Return -1
        End Function

        Private Shared Function Campo(ByVal e As String(), ByVal i As Integer) As String
            If i < e.Length Then Return e(i)
            Return ""
        End Function

        ''' <summary>Writes the text into the buffer as UTF-16 ending in a NUL (cut to fit).</summary>
        Private Shared Sub Llenar(ByVal buf() As Byte, ByVal texto As String)
            If buf Is Nothing Then Return
            Array.Clear(buf, 0, buf.Length)
            Dim b() As Byte = System.Text.Encoding.Unicode.GetBytes(texto)
            Array.Copy(b, buf, Math.Min(b.Length, (buf.Length - 2) And Not 1))
        End Sub

        Public Shared Function CreateRasEntry(ByVal strEntry As String, ByVal user As String, ByVal password As String, ByVal domain As String, ByVal countryCode As Integer, ByVal phone As String, ByVal area As String, ByVal device As String, ByVal reserved As String) As Integer
            SyncLock m_Lock
                Dim entradas As List(Of String()) = LeerEntradas()
                Dim nueva() As String = {strEntry, user, password, domain, countryCode.ToString(), phone, area, device, reserved}
                Dim i As Integer = Buscar(entradas, strEntry)
                If i >= 0 Then entradas(i) = nueva Else entradas.Add(nueva)
                EscribirEntradas(entradas)
                Return 0
            End SyncLock
        End Function

        Public Shared Function GetRasEntry(ByVal strEntry As String, ByVal baUser() As Byte, ByVal baPassword() As Byte, ByVal baDomain() As Byte, ByRef dwCountryCode As Integer, ByVal baPhone() As Byte, ByVal baArea() As Byte, ByVal baDevice() As Byte, ByVal baReserved() As Byte) As Integer
            SyncLock m_Lock
                Dim entradas As List(Of String()) = LeerEntradas()
                Dim i As Integer = Buscar(entradas, strEntry)
                If i < 0 Then Return -ERROR_CANNOT_FIND_PHONEBOOK_ENTRY
                Dim e() As String = entradas(i)
                Llenar(baUser, Campo(e, 1))
                Llenar(baPassword, Campo(e, 2))
                Llenar(baDomain, Campo(e, 3))
                dwCountryCode = CInt(Val(Campo(e, 4)))
                Llenar(baPhone, Campo(e, 5))
                Llenar(baArea, Campo(e, 6))
                Llenar(baDevice, Campo(e, 7))
                Llenar(baReserved, Campo(e, 8))
                Return 0
            End SyncLock
        End Function

        Public Shared Function DeleteEntry(ByVal strEntry As String) As Integer
            SyncLock m_Lock
                Dim entradas As List(Of String()) = LeerEntradas()
                Dim i As Integer = Buscar(entradas, strEntry)
                If i < 0 Then Return -ERROR_CANNOT_FIND_PHONEBOOK_ENTRY
                entradas.RemoveAt(i)
                EscribirEntradas(entradas)
                Return 0
            End SyncLock
        End Function

        Public Shared Function EnumEntries(ByVal buf() As Byte) As Integer
            SyncLock m_Lock
                Dim nombres As New List(Of String)
                For Each e As String() In LeerEntradas()
                    nombres.Add(e(0))
                Next
                Llenar(buf, String.Join("\", nombres.ToArray()))
                Return nombres.Count
            End SyncLock
        End Function

        Public Shared Function EnumDev(ByVal buf() As Byte) As Integer
            SyncLock m_Lock
                Dim dispositivos As New List(Of String)
                For Each e As String() In LeerEntradas()
                    Dim d As String = Campo(e, 7)
                    If d.Length > 0 AndAlso Not dispositivos.Contains(d) Then dispositivos.Add(d)
                Next
                Llenar(buf, String.Join("\", dispositivos.ToArray()))
                Return dispositivos.Count
            End SyncLock
        End Function

        Public Shared Function EnumConnections(ByVal buf() As Byte) As Integer
            SyncLock m_Lock
                Dim nombres As New List(Of String)(m_Conexiones.Values)
                Llenar(buf, String.Join("/", nombres.ToArray()))
                Return nombres.Count
            End SyncLock
        End Function

        ''' <summary>A handle above 0 for an entry of the phonebook.</summary>
        Public Shared Function Dial(ByVal strEntry As String) As Integer
            SyncLock m_Lock
                If Buscar(LeerEntradas(), strEntry) < 0 Then Return -ERROR_CANNOT_FIND_PHONEBOOK_ENTRY
                m_UltimoHandle += 1
                m_Conexiones.Add(m_UltimoHandle, strEntry)
                Return m_UltimoHandle
            End SyncLock
        End Function

        Public Shared Function HangUp(ByVal hConn As Integer) As Integer
            SyncLock m_Lock
                If Not m_Conexiones.Remove(hConn) Then Return -ERROR_PORT_NOT_CONNECTED
                Return 0
            End SyncLock
        End Function
    End Class

End Namespace
