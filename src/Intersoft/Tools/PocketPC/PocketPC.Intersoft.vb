' Collects small Pocket PC helpers built on the CEWinAPI wrappers. They bring a form's window to
' the front by its caption, add or remove a top-level menu item, set the device's local date and
' time, show or query the soft input panel, and toggle the wait cursor. The classes are
' independent and expose only shared members. The only state kept anywhere is CWaitCursor's record
' of the last cursor request.
Imports PocketPC.Intersoft.CEWinAPI
Imports PocketPC.Intersoft.CEWinAPI.WindowsUIServices
Imports PocketPC.Intersoft.CEWinAPI.InputPanel
Imports PocketPC.Intersoft.CEWinAPI.Time

Namespace Intersoft.Tools.PocketPC
    ''' <summary> PocketPCElements.
    ''' </summary>
    Public Class PocketPCElements
        Public Shared Sub ShowStart(ByVal Form As System.Windows.Forms.Form, Optional ByVal bShow As Boolean = True)
            Dim stTmp As String
            stTmp = Form.Text
        End Sub
        Public Shared Sub ShowTaskBar(ByVal Form As System.Windows.Forms.Form, Optional ByVal bShow As Boolean = True)
            Dim stTmp As String
            stTmp = Form.Text
        End Sub

        ' Mover el Formulario al frente, por si está más atras
        Public Shared Sub MoverAlFrente(ByVal Form As System.Windows.Forms.Form)
            Dim stTmp As String = Form.Text
            ' FindWindow is called without a class name, so the window is matched by caption
            ' alone. If several windows share the caption, whichever one FindWindow returns is the
            ' one raised.
            Dim hform As IntPtr = Windows.FindWindow(Nothing, stTmp)
            Windows.SetForegroundWindow(hform)
        End Sub

        ''' <summary>
        ''' Makes Item present among MainMenu's top-level items when bMostrar is True, and absent
        ''' when it is False. Membership is checked with Equals first, so this method never adds an
        ''' item twice or removes one that is not there.
        ''' </summary>
        Public Shared Function MostrarMenu(ByVal MainMenu As System.Windows.Forms.Menu, ByVal Item As System.Windows.Forms.MenuItem, ByVal bMostrar As Boolean) As Boolean
            Dim bExiste As Boolean, Temp As System.Windows.Forms.MenuItem
            For Each Temp In MainMenu.MenuItems
                If Temp.Equals(Item) Then
                    bExiste = True
                    Exit For
                End If
            Next
            If (Not bMostrar) And bExiste Then MainMenu.MenuItems.Remove(Item)
            If bMostrar And (Not bExiste) Then MainMenu.MenuItems.Add(Item)
        End Function

        Public Shared Function RunPrevInstance(ByVal WindowCaption As String) As Boolean
            Dim fFound As Boolean = False

            Return fFound
        End Function
    End Class

    Public Class DateTimeUtility
        Public Shared Function SetDateTime(ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, ByVal iHour As Integer, ByVal iMinute As Integer, ByVal iSecond As Integer) As Boolean
            Dim bResult As Boolean
            ' Each part goes through Convert.ToUInt16, which throws OverflowException for values
            ' below 0 or above 65535. Other out-of-range values, such as month 13, are not checked
            ' here and reach SetLocalTime as given.
            Dim MyLocalTime As Time.SystemTime = New SystemTime(Convert.ToUInt16(iYear), Convert.ToUInt16(iMonth), Convert.ToUInt16(iDay), Convert.ToUInt16(iHour), Convert.ToUInt16(iMinute), Convert.ToUInt16(iSecond))

            bResult = Time.SetLocalTime(MyLocalTime)
            Return bResult
        End Function

        ''' <summary>
        ''' Milliseconds of dt are dropped, because only whole seconds are passed on.
        ''' </summary>
        Public Shared Function SetDateTime(ByVal dt As Date) As Boolean
            Dim bResult As Boolean

            bResult = SetDateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second)

            Return bResult
        End Function

        Public Shared Function SetDate(ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer) As Boolean
            Dim bResult As Boolean
            ' Keeps the current time of day, read once from Date.Now, and replaces only the date.
            ' Called at 14:30:10, it sets the given day at 14:30:10.
            Dim fTemp As Date = Date.Now
            bResult = SetDateTime(iYear, iMonth, iDay, fTemp.Hour, fTemp.Minute, fTemp.Second)

            Return bResult
        End Function

        Public Shared Function SetDate(ByVal fecha As Date) As Boolean
            Dim bResult As Boolean
            Dim fTemp As Date = Date.Now

            bResult = SetDateTime(fecha.Year, fecha.Month, fecha.Day, fTemp.Hour, fTemp.Minute, fTemp.Second)

            Return bResult
        End Function

        Public Shared Function SetTime(ByVal iHour As Integer, ByVal iMinute As Integer, ByVal iSecond As Integer) As Boolean
            Dim bResult As Boolean
            Dim fTemp As Date = Date.Now

            ' Keeps today's year, month and day from Date.Now and replaces only the hour, minute
            ' and second.
            bResult = SetDateTime(fTemp.Year, fTemp.Month, fTemp.Day, iHour, iMinute, iSecond)
            Return bResult
        End Function

        Public Shared Function SetTime(ByVal time As Date) As Boolean
            Dim bResult As Boolean
            Dim fTemp As Date = Date.Now

            ' Only the time-of-day parts of time are used, and its date is ignored.
            bResult = SetDateTime(fTemp.Year, fTemp.Month, fTemp.Day, time.Hour, time.Minute, time.Second)
            Return bResult
        End Function

    End Class

    Public Class InputPanel
        Public Shared Sub ShowInputPanel(Optional ByVal bShow As Boolean = True)
            ' Any exception from the native call is caught and dropped, so failures are silent to
            ' the caller.
            Try
                If bShow Then
                    SipShowIM(SIPStatus.SIPF_ON)
                Else
                    SipShowIM(SIPStatus.SIPF_OFF)
                End If
            Catch ex As Exception

            End Try
        End Sub
        Public Shared Function IsVisibleElSIP() As Boolean
            Dim Mensaje As SIPINFO
            SipGetInfo(Mensaje)
            ' Reports visibility by testing only the lowest bit of fdwFlags after SipGetInfo fills
            ' the structure.
            Return (Mensaje.fdwFlags And 1) <> 0
        End Function
    End Class

    ''' <summary> Permite Mostrar o esconder el cursor del mouse en modo de espera (un resolver)
    ''' </summary>
    Public Class CWaitCursor
        ''' <summary>
        ''' Last state requested through ShowWaitCursor, shared by all callers. It starts as False.
        ''' </summary>
        Protected Shared m_bShow As Boolean = False
        Public Shared Sub ShowWaitCursor(ByVal bShowCursor As Boolean)
            ' Skips the native calls when the requested state matches the recorded one, so
            ' repeated calls cost nothing.
            If m_bShow = bShowCursor Then Exit Sub
            Dim hCursorWait, lpIDCur As Integer
            lpIDCur = &H7F02 ' Reloj de arena
            hCursorWait = 0
            If bShowCursor Then hCursorWait = Cursors.LoadCursor(0, lpIDCur)
            ' When hiding, hCursorWait stays 0, and SetCursor is given 0.
            Cursors.SetCursor(hCursorWait)
            m_bShow = bShowCursor
        End Sub
    End Class

End Namespace
