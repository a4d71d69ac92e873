Imports System.Reflection

''' <summary>
''' While a test drives a form on this thread, closes every modal window the code opens
''' (FrmSmartMessage through AppMsg, MessageBox, any ShowDialog) and records what it said: the
''' caption, then the visible texts of its controls, joined with " | ". Mono's MessageBox paints its
''' message instead of using a label; its text is read from the form's msgbox_text field.
''' A WinForms timer polls Application.OpenForms, so it also ticks inside the modal loops.
''' </summary>
Public Class DialogWatcher
    Implements IDisposable

    ''' <summary>One line per closed dialog, in the order they appeared.</summary>
    Public ReadOnly Property Seen As New List(Of String)
    ''' <summary>The result each dialog is closed with; Answers are used first, one per dialog.</summary>
    Public Property Answer As DialogResult
    Public ReadOnly Property Answers As New Queue(Of DialogResult)

    Private ReadOnly handled As New HashSet(Of Form)
    Private ReadOnly poll As New Timer With {.Interval = 50}

    Public Sub New(Optional answer As DialogResult = DialogResult.OK)
        Me.Answer = answer
        AddHandler poll.Tick, AddressOf Poll_Tick
        poll.Start()
    End Sub

    Public ReadOnly Property AllText As String
        Get
            Return String.Join(Environment.NewLine, Seen)
        End Get
    End Property

    Private Sub Poll_Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Not f.Visible OrElse handled.Contains(f) Then Continue For
            handled.Add(f)
            Seen.Add(Describe(f))
            f.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), Answer)
        Next
    End Sub

    Public Shared Function Describe(f As Form) As String
        Dim parts As New List(Of String) From {f.Text}
        Dim boxText = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        If boxText IsNot Nothing Then parts.Add(Convert.ToString(boxText.GetValue(f)))
        CollectTexts(f, parts)
        Return String.Join(" | ", parts.Where(Function(t) Not String.IsNullOrWhiteSpace(t)))
    End Function

    Private Shared Sub CollectTexts(parent As Control, parts As List(Of String))
        For Each c As Control In parent.Controls
            If Not c.Visible Then Continue For
            If Not TypeOf c Is TextBoxBase Then parts.Add(c.Text)
            CollectTexts(c, parts)
        Next
    End Sub

    ''' <summary>
    ''' Pumps this thread's messages (so timers, Shown and the watcher run) until the condition holds
    ''' or the time is up. Returns the condition's last value.
    ''' </summary>
    Public Shared Function PumpUntil(condition As Func(Of Boolean), Optional timeoutMs As Integer = 15000) As Boolean
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While watch.ElapsedMilliseconds < timeoutMs
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        poll.Stop()
        poll.Dispose()
    End Sub

End Class
