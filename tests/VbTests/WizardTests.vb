Imports System.IO
Imports System.Reflection
Imports WhatsAppSenderPro

''' <summary>
''' First-setup wizard, subscription recovery and in-app activation (jobs 4, 5, 6). The vendor's
''' server (api.dravovo.example) is not rebuilt, so every server call here is refused.
''' </summary>
Public Class WizardTests

    ''' <summary>
    ''' Reads a private instance field by name through reflection and casts it to T. A wrong name
    ''' makes GetField return Nothing, so the call throws rather than returning a default.
    ''' </summary>
    Private Shared Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>Pumps this thread's messages (where the forms' awaits continue) until done() holds.</summary>
    Friend Shared Sub WaitFor(done As Func(Of Boolean))
        ' Caps the wait at 90 seconds. On timeout the loop simply ends without error, so the
        ' caller's next assertion is what reports the failure.
        Dim deadline = DateTime.UtcNow.AddSeconds(90)
        Do Until done() OrElse DateTime.UtcNow > deadline
            ' DoEvents runs queued window messages, which lets continuations posted back to this
            ' thread make progress. The 20 ms sleep keeps the loop from spinning a core.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>The wizard as Program.Main opens it on a new machine: empty database, no activation file.</summary>
    Private Shared Function StartWizard() As FrmFirstSetupWizard
        ' The database is reset and selected before the form is constructed, so the wizard starts
        ' against an empty database.
        TestDb.Reset()
        TestDb.UseDatabase(TestDb.Database)
        ' Removes any activation file an earlier test may have left, so the wizard starts
        ' unactivated.
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOVO", "activation.settings"))
        Dim wizard As New FrmFirstSetupWizard()
        wizard.Show()
        ' Waits until the form's txtActivationCode field has been assigned, so its controls exist
        ' before the test writes into them.
        WaitFor(Function() Field(Of TextBox)(wizard, "txtActivationCode") IsNot Nothing)
        Return wizard
    End Function

    ''' <summary>Types the number and code into the activation step, presses Next and returns the step's status text.</summary>
    Private Shared Function Activate(wizard As FrmFirstSetupWizard, number As String, code As String) As String
        Field(Of TextBox)(wizard, "txtMinistryNumber").Text = number
        Field(Of TextBox)(wizard, "txtActivationCode").Text = code
        Field(Of Button)(wizard, "btnNext").PerformClick()
        ' PerformClick runs the handler only up to its first await. Pumping until IsBusy reads
        ' false lets the rest finish before the status label is read.
        WaitFor(Function() Not Field(Of Boolean)(wizard, "IsBusy"))
        Return Field(Of Label)(wizard, "lblActivationStatus").Text
    End Function

    <Fact>
    Public Sub Wizard_RefusesAComplexNumberForAStandaloneSchool_ByItsOwnCheck()
        ' The refusal must come from the wizard itself, and CurrentStep staying 0 shows the wizard
        ' did not advance past activation.
        Using watcher As New DialogWatcher(), wizard = StartWizard()
            Dim status = Activate(wizard, "CMP4455", "V7-CMP4455-ABCDEF-GHJKLM")
            Console.WriteLine("wizard says: " & status)
            Assert.Equal("هذا الرقم مخصص لمجمع. اختر مجمع مدرسي.", status)
            Assert.Equal(0, Field(Of Integer)(wizard, "CurrentStep"))
        End Using
    End Sub

    <Fact>
    Public Sub Wizard_WellFormedCode_IsRefusedByTheUnreachableServer()
        Using watcher As New DialogWatcher(), wizard = StartWizard()
            Dim status = Activate(wizard, "12345", "V7-12345-ABCDEF-GHJKLM")
            Console.WriteLine("wizard says: " & status)
            ' The status must name the server host, which shows the code passed the local checks
            ' and failed on the network call.
            Assert.Contains("api.dravovo.example", status)
            Assert.False(Field(Of Boolean)(wizard, "ActivationCompleted"))
            Assert.Equal(0, Field(Of Integer)(wizard, "CurrentStep"))
            ' No SystemSettings row whose name starts with PlatformActivat may exist after the
            ' server refusal.
            Assert.Equal(0, CInt(TestDb.Scalar("SELECT COUNT(*) FROM dbo.SystemSettings WHERE SettingName LIKE N'PlatformActivat%'")))
        End Using
    End Sub

    <Fact>
    Public Sub Recovery_CodeRequest_IsRefusedByTheUnreachableServer()
        Using watcher As New DialogWatcher(), recovery As New FrmZenletra7ExistingSubscriptionRecovery()
            recovery.SetSchoolCode("12345")
            recovery.Show()
            Field(Of TextBox)(recovery, "txtMobile").Text = "0551234567"
            Field(Of Button)(recovery, "btnContinue").PerformClick()
            ' The form's own _busy flag marks the pending request, and the loop waits for it to
            ' clear.
            WaitFor(Function() Not Field(Of Boolean)(recovery, "_busy"))
            Dim status = Field(Of Label)(recovery, "lblMessage").Text
            Console.WriteLine("recovery says: " & status)
            Assert.StartsWith("تعذرت العملية", status)
            ' With _requestSent still false and txtOtp hidden, the form stayed on the
            ' mobile-number step.
            Assert.False(Field(Of Boolean)(recovery, "_requestSent"))
            Assert.False(Field(Of TextBox)(recovery, "txtOtp").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub MainWindowActivation_RefusesAMalformedCode_ThenTheServerRefusesAWellFormedOne()
        Using watcher As New DialogWatcher(), main As New FrmMain(), txtSchool As New TextBox(), txtCode As New TextBox(), btn As New Button()
            ' The private async method is called directly through reflection, and it returns a
            ' Task(Of Boolean).
            Dim activate = GetType(FrmMain).GetMethod("ActivateCentralPlatformWithSchoolCode", BindingFlags.Instance Or BindingFlags.NonPublic)
            ' The two codes differ only in the middle group, 99999 versus the school code 12345
            ' passed in. The watcher checks below rely on this order: the first message is Seen(0)
            ' and the second is Seen(1).
            For Each code In {"V7-99999-ABCDEF-GHJKLM", "V7-12345-ABCDEF-GHJKLM"}
                Dim result = CType(activate.Invoke(main, New Object() {"12345", code, txtSchool, txtCode, btn}), Task(Of Boolean))
                ' Pumping until the task completes avoids reading Result while its continuations
                ' still need this thread.
                WaitFor(Function() result.IsCompleted)
                Assert.False(result.Result)
            Next
            Console.WriteLine("main window says: " & watcher.AllText)
            Assert.Contains("صيغة كود التفعيل غير صحيحة", watcher.Seen(0))
            Assert.Contains("api.dravovo.example", watcher.Seen(1))
        End Using
    End Sub

End Class
