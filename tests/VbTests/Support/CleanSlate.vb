Imports System.IO
Imports System.Reflection
Imports Xunit.Sdk

''' <summary>
''' Runs around every test (AssemblySettings.vb applies it to the assembly), so that no test sees
''' what an earlier one left behind. 003's windows start WinForms timers and message filters that
''' disposing the window does not stop: FrmMain's read-only guard, for one, disables every
''' save-like button of every open window twice a second once its subscription check has failed,
''' Mono's own file dialogs included. Before a test: no complex-schools.ini or activation.settings
''' from another test. After it: every window still open is disposed, every WinForms timer of 003
''' or of the tests and every message filter of 003 still running is stopped, and the user is
''' signed out.
''' A modal window still open after DialogLimit is closed with its cancel button (else with
''' Cancel), and the test fails naming it, instead of the run hanging in its modal loop.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public NotInheritable Class CleanSlateAttribute
    Inherits BeforeAfterTestAttribute

    Public Shared ReadOnly DialogLimit As TimeSpan = TimeSpan.FromSeconds(60)

    Private Shared ReadOnly ProgramAssembly As Assembly = GetType(WhatsAppSenderPro.FrmMain).Assembly
    Private Shared ReadOnly TestsAssembly As Assembly = GetType(CleanSlateAttribute).Assembly
    Private Const Hidden As BindingFlags = BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.NonPublic

    Private deadline As Timer
    Private ReadOnly modalSince As New Dictionary(Of Form, Date)
    Private ReadOnly overdue As New List(Of String)

    Public Overrides Sub Before(methodUnderTest As MethodInfo)
        For Each file In {Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "DRAVOVO", "complex-schools.ini"),
                          Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO", "activation.settings")}
            If IO.File.Exists(file) Then IO.File.Delete(file)
        Next
        modalSince.Clear()
        overdue.Clear()
        deadline = New Timer With {.Interval = 1000}
        AddHandler deadline.Tick, AddressOf Deadline_Tick
        deadline.Start()
    End Sub

    Private Sub Deadline_Tick(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x.Visible).ToList()
            If Not modalSince.ContainsKey(f) Then modalSince(f) = Date.Now
            If Date.Now - modalSince(f) < DialogLimit Then Continue For
            overdue.Add(DialogWatcher.Describe(f))
            modalSince(f) = Date.Now
            If f.CancelButton IsNot Nothing Then f.CancelButton.PerformClick() Else f.DialogResult = DialogResult.Cancel
        Next
    End Sub

    Public Overrides Sub After(methodUnderTest As MethodInfo)
        deadline?.Dispose()
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Dispose()
        Next
        StopTimers()
        Dim filters = CType(GetType(Application).GetField("message_filters", Hidden)?.GetValue(Nothing), IList)
        If filters IsNot Nothing Then
            For Each mf In filters.Cast(Of IMessageFilter)().Where(Function(x) x.GetType().Assembly Is ProgramAssembly).ToList()
                Application.RemoveMessageFilter(mf)
            Next
        End If
        WhatsAppSenderPro.SecurityManager.SignOut()
        If overdue.Count > 0 Then Throw New TimeoutException("still open after " & DialogLimit.TotalSeconds & " s, closed: " & String.Join(Environment.NewLine, overdue))
    End Sub

    ''' <summary>Mono keeps the started timers in its X11 driver: per thread, and unattached.</summary>
    Private Shared Sub StopTimers()
        Dim x11 = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        If x11 Is Nothing Then Return
        Dim lists As New List(Of IList) From {CType(x11.GetField("unattached_timer_list", Hidden).GetValue(Nothing), IList)}
        For Each queue In CType(x11.GetField("MessageQueues", Hidden).GetValue(Nothing), IDictionary).Values.Cast(Of Object)().ToList()
            lists.Add(CType(queue.GetType().GetField("timer_list", Hidden).GetValue(queue), IList))
        Next
        Dim tick = GetType(Timer).GetField("Tick", Hidden)
        For Each t In lists.Where(Function(l) l IsNot Nothing).SelectMany(Function(l) l.Cast(Of Timer)().ToList())
            Dim handler = CType(tick.GetValue(t), [Delegate])
            If handler IsNot Nothing AndAlso handler.GetInvocationList().Any(Function(d) d.Method.DeclaringType?.Assembly Is ProgramAssembly OrElse d.Method.DeclaringType?.Assembly Is TestsAssembly) Then t.Stop()
        Next
    End Sub

End Class
