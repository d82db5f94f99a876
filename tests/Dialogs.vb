Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the dialogs a command shows, as a person would: each dialog that opens, message
''' boxes included, gets the next answer in turn. When the answers run out, a message box gets
''' its first button and any other form is closed. Messages records what was shown.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly m_answers As New Queue(Of Action(Of Form))
    Private ReadOnly m_done As New HashSet(Of Form)
    Private WithEvents m_timer As New Timer With {.Interval = 50}

    Public Sub New(ParamArray answers As Action(Of Form)())
        For Each a In answers
            m_answers.Enqueue(a)
        Next
        m_timer.Start()
    End Sub

    ''' <summary>Clicks the button with this text (an "&amp;" in the text is ignored).</summary>
    Public Shared Function Click(ByVal text As String) As Action(Of Form)
        Return Sub(f) Find(Of Button)(f, Function(b) b.Text.Replace("&", "") = text).PerformClick()
    End Function

    Public Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal match As Func(Of T, Boolean)) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso match(CType(c, T)) Then Return CType(c, T)
            Dim inner = Find(Of T)(c, match)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
        Dim forms = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso Not m_done.Contains(f)).ToList()
        If forms.Count = 0 Then Return
        Dim top = forms.Last()
        m_done.Add(top)
        Dim field = top.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Messages.Add(If(field Is Nothing, top.Text, top.Text & ": " & CStr(field.GetValue(top))))
        ' Answered after this tick, so that a dialog the answer opens gets ticks of its own.
        If m_answers.Count > 0 Then
            Dim answer = m_answers.Dequeue()
            top.BeginInvoke(Sub() answer(top))
        ElseIf field IsNot Nothing Then
            top.BeginInvoke(Sub() Find(Of Button)(top, Function(b) True).PerformClick())
        Else
            top.BeginInvoke(Sub() top.Close())
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Stop()
        m_timer.Dispose()
    End Sub
End Class
