' Stand-in for the Windows CE system calls (coredll.dll and aygshell.dll) that the program
' declares as PocketPC.Intersoft.CEWinAPI: finding and activating a window, the wait cursor,
' the input panel (SIP) and the device clock. Here they act on this machine's Windows Forms;
' the device clock is kept in the stand-in and this machine's clock is never changed.
' The file functions (FileIO, Time.SetFileTime) are in CEWinAPI.FileIO.vb.

Namespace PocketPC.Intersoft.CEWinAPI

    ''' <summary>Windows: a window is an open form, found by its caption; the foreground one has the focus.</summary>
    Public Class Windows
        Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
            For Each f As Global.System.Windows.Forms.Form In Global.System.Windows.Forms.Application.OpenForms
                If f.Text = lpWindowName Then Return f.Handle
            Next
            Return IntPtr.Zero
        End Function

        Public Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
            Dim f As Global.System.Windows.Forms.Form = TryCast(Global.System.Windows.Forms.Control.FromHandle(hWnd), Global.System.Windows.Forms.Form)
            If f Is Nothing Then Return False
            f.Activate()
            Return f.Focus()
        End Function
    End Class

    ''' <summary>Only imported by the program.</summary>
    Public Class WindowsUIServices
    End Class

    ''' <summary>Cursors: a cursor handle is its resource id (IDC_WAIT = &amp;H7F02).</summary>
    Public Class Cursors
        Private Const IDC_WAIT As Integer = &H7F02

        Public Shared Function LoadCursor(ByVal hInstance As Integer, ByVal lpCursorName As Integer) As Integer
            Return lpCursorName
        End Function

        ''' <summary>Shows the cursor of the handle (0 or another: the normal one); returns the previous.</summary>
        Public Shared Function SetCursor(ByVal hCursor As Integer) As Integer
            Dim anterior As Integer = If(Global.System.Windows.Forms.Cursor.Current Is Global.System.Windows.Forms.Cursors.WaitCursor, IDC_WAIT, 0)
            If hCursor = IDC_WAIT Then
                Global.System.Windows.Forms.Cursor.Current = Global.System.Windows.Forms.Cursors.WaitCursor
            Else
                Global.System.Windows.Forms.Cursor.Current = Global.System.Windows.Forms.Cursors.Default
            End If
            Return anterior
        End Function
    End Class

    ''' <summary>Input panel: keeps whether it is shown.</summary>
    Public Class InputPanel
        Public Enum SIPStatus
            SIPF_OFF = 0
            SIPF_ON = 1
        End Enum

        Public Structure SIPINFO
            Public cbSize As Integer
            Public fdwFlags As Integer
        End Structure

        Private Shared m_bVisible As Boolean

        Public Shared Function SipShowIM(ByVal dwFlag As SIPStatus) As Integer
            m_bVisible = (dwFlag = SIPStatus.SIPF_ON)
            Return 1
        End Function

        ''' <summary>Bit 1 of fdwFlags (SIPF_ON) tells that the panel is shown.</summary>
        Public Shared Function SipGetInfo(ByRef pSipInfo As SIPINFO) As Integer
            If m_bVisible Then
                pSipInfo.fdwFlags = pSipInfo.fdwFlags Or SIPStatus.SIPF_ON
            Else
                pSipInfo.fdwFlags = pSipInfo.fdwFlags And Not SIPStatus.SIPF_ON
            End If
            Return 1
        End Function
    End Class

    ''' <summary>Device clock: the time set is kept here, this machine's clock is untouched.</summary>
    Partial Public Class Time
        Public Structure SystemTime
            Public wYear As UInt16
            Public wMonth As UInt16
            Public wDayOfWeek As UInt16
            Public wDay As UInt16
            Public wHour As UInt16
            Public wMinute As UInt16
            Public wSecond As UInt16
            Public wMilliseconds As UInt16

            Public Sub New(ByVal wYear As UInt16, ByVal wMonth As UInt16, ByVal wDay As UInt16, ByVal wHour As UInt16, ByVal wMinute As UInt16, ByVal wSecond As UInt16)
                Me.wYear = wYear
                Me.wMonth = wMonth
                Me.wDay = wDay
                Me.wHour = wHour
                Me.wMinute = wMinute
                Me.wSecond = wSecond
            End Sub
        End Structure

        Private Shared m_DeviceTime As Date
        Private Shared m_bDeviceTime As Boolean

        ''' <summary>False, and nothing kept, for a time that does not exist.</summary>
        Public Shared Function SetLocalTime(ByRef t As SystemTime) As Boolean
            Try
                m_DeviceTime = New Date(t.wYear, t.wMonth, t.wDay, t.wHour, t.wMinute, t.wSecond)
                m_bDeviceTime = True
                Return True
            Catch ex As ArgumentOutOfRangeException
                Return False
            End Try
        End Function

        ''' <summary>The device time last set (this machine's time while none was set).</summary>
        Public Shared Sub GetLocalTime(ByRef t As SystemTime)
            Dim d As Date = If(m_bDeviceTime, m_DeviceTime, Date.Now)
            t = New SystemTime(CUShort(d.Year), CUShort(d.Month), CUShort(d.Day), CUShort(d.Hour), CUShort(d.Minute), CUShort(d.Second))
            t.wDayOfWeek = CUShort(d.DayOfWeek)
        End Sub
    End Class

End Namespace
