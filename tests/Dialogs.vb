Imports System.Windows.Forms

''' <summary>
''' Drives the modal windows a call opens (message boxes and the program's screens) from a
''' timer on the calling thread, so that a test can answer them as a user would.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Private WithEvents m_Timer As New Timer With {.Interval = 50}
    Private m_Handler As Func(Of Form, Boolean)
    Private m_Vistos As New List(Of Form)
    ''' <summary>Texts of the message boxes answered, in order.</summary>
    Public ReadOnly Textos As New List(Of String)
    Private m_Respuestas As New Queue(Of DialogResult)

    ''' <summary>
    ''' Message boxes get the given answers in order (Yes, No, OK…); every other form that
    ''' opens goes to the handler, which returns True once it has dealt with it.
    ''' </summary>
    Public Sub New(ByVal handler As Func(Of Form, Boolean), ByVal ParamArray respuestas() As DialogResult)
        m_Handler = handler
        For Each r As DialogResult In respuestas
            m_Respuestas.Enqueue(r)
        Next
        m_Timer.Start()
    End Sub

    Public Sub New(ByVal ParamArray respuestas() As DialogResult)
        Me.New(Nothing, respuestas)
    End Sub

    Public Shared Function EsMensaje(ByVal f As Form) As Boolean
        Return f.GetType().Name.Contains("MessageBox")
    End Function

    ''' <summary>The text of a message box (Mono draws it itself: msgbox_text).</summary>
    Public Shared Function TextoDe(ByVal f As Form) As String
        Return CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
    End Function

    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        For Each f As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            If m_Vistos.Contains(f) OrElse Not f.Visible Then Continue For
            If EsMensaje(f) Then
                m_Vistos.Add(f)
                Textos.Add(TextoDe(f))
                f.DialogResult = If(m_Respuestas.Count > 0, m_Respuestas.Dequeue(), DialogResult.OK)
            ElseIf m_Handler IsNot Nothing AndAlso m_Handler(f) Then
                m_Vistos.Add(f)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Stop()
        m_Timer.Dispose()
    End Sub
End Class
