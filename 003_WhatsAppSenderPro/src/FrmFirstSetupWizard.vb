' Runs a borderless first-run setup wizard that takes a school or school complex through five
' steps: activation, the first administrator account, school or complex-stage data, location and
' system options, and a final review. On Load the form builds its header, step bar, content area
' and footer in code. Shown then restores saved progress and either closes with OK, when
' activation and the administrator account already exist, or opens at the right step.
' ShowCurrentStep rebuilds the content card for CurrentStep and then calls UpdateSteps to redraw
' the step bar and button states, so any step change must go through it. Before the first
' administrator is created, the code checks the target SQL database and a time-limited OTP proof
' tied to the principal's mobile and the activated school code.
Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient

Partial Public Class FrmFirstSetupWizard
    Inherits Form

    ''' <summary>
    ''' Holds designer-created components; Dispose releases it only when it was assigned.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Private Const ACTIVATE_URL As String = "https://api.dravovo.example/api/school-client/login"

    Private Const SETTING_PLATFORM_ACTIVATED As String = "PlatformActivated"
    Private Const SETTING_ACTIVATION_SCHOOL_CODE As String = "PlatformActivationSchoolCode"
    Private Const SETTING_ACTIVATION_SCHOOL_NAME As String = "PlatformActivationSchoolName"
    Private Const SETTING_ACTIVATION_DEVICE_KEY As String = "PlatformActivationDeviceKey"
    Private Const SETTING_ACTIVATION_DATE As String = "PlatformActivationDate"
    ''' <summary>
    ''' Shown reads this key and writes "1" to it once activation and the administrator account are
    ''' both complete.
    ''' </summary>
    Private Const SETTING_FIRST_SETUP_COMPLETED As String = "FirstSetupCompleted"

    ''' <summary>
    ''' Palette shared by the header, step bar and cards: Navy marks titles and the current step,
    ''' Green marks completed steps and success text, and FutureLine marks steps not yet reached.
    ''' </summary>
    Private ReadOnly Navy As Color = Color.FromArgb(7, 42, 91)
    Private ReadOnly Green As Color = Color.FromArgb(0, 166, 100)
    Private ReadOnly PageBack As Color = Color.FromArgb(247, 249, 252)
    Private ReadOnly CardBorder As Color = Color.FromArgb(205, 214, 225)
    Private ReadOnly MutedText As Color = Color.FromArgb(105, 115, 130)
    Private ReadOnly FutureLine As Color = Color.FromArgb(224, 229, 236)

    Private pnlHeader As Panel
    Private pnlSteps As Panel
    Private pnlContent As Panel
    Private pnlFooter As Panel
    Private btnNext As ZenletraRoundedButton
    Private btnBack As ZenletraRoundedButton
    Private btnCancel As ZenletraRoundedButton

    ''' <summary>
    ''' Zero-based index into StepNames, from 0 (activation) to 4 (review); ShowCurrentStep
    ''' dispatches on it and UpdateSteps colours the bar from it.
    ''' </summary>
    Private CurrentStep As Integer = 0
    ''' <summary>
    ''' While True, UpdateSteps keeps the Back button disabled.
    ''' </summary>
    Private IsBusy As Boolean = False

    ''' <summary>
    ''' Default captions, one per wizard step in display order; GetSetupStepName replaces entries 1
    ''' and 2 in complex mode, and the array length sets the step count and the width of each bar
    ''' item.
    ''' </summary>
    Private ReadOnly StepNames() As String = {
        "التفعيل",
        "حساب المدير",
        "بيانات المدرسة",
        "الموقع والأنظمة",
        "المراجعة والبدء"
    }

    Private txtMinistryNumber As TextBox
    Private txtActivationCode As TextBox
    Private lblActivationStatus As Label
    ''' <summary>
    ''' Filled once activation succeeds; it prefills the ministry number box and binds the OTP proof
    ''' to this code.
    ''' </summary>
    Private ActivatedSchoolCode As String = ""
    Private ActivatedSchoolName As String = ""
    Private ActivationCompleted As Boolean = False
    ''' <summary>
    ''' In recovery mode, for a standalone entity on step 0, the Next button shows an OTP recovery
    ''' caption and the login link offers to finish an existing account.
    ''' </summary>
    Private standaloneRecoveryMode As Boolean = False

    Private txtAdminFullName As TextBox
    Private txtAdminUserName As TextBox
    Private txtAdminMobile As TextBox
    Private txtAdminPassword As TextBox
    Private txtAdminPasswordConfirm As TextBox
    Private lblAdminStatus As Label
    Private AdministratorCompleted As Boolean = False
    Private txtPrincipalOtpCode As TextBox
    Private btnRequestPrincipalOtp As Button
    Private btnVerifyPrincipalOtp As Button
    ''' <summary>
    ''' OTP proof state for the principal: the token, the mobile and school code it was issued for,
    ''' and its UTC expiry. HasMatchingPrincipalProof needs all of them, and ResetPrincipalOtpProof
    ''' clears them together.
    ''' </summary>
    Private principalProof As String = ""
    Private principalProofMobile As String = ""
    Private principalProofSchool As String = ""
    Private principalProofExpiresUtc As DateTime = DateTime.MinValue
    Private principalCreationOperationId As String = ""
    Private txtSchoolName As TextBox
    Private txtEducationDept As TextBox
    Private txtPrincipalName As TextBox
    Private txtSchoolMobile As TextBox
    Private txtSchoolPhone As TextBox
    Private picSchoolLogoSetup As PictureBox
    Private lblLogoPath As Label
    Private SelectedLogoPath As String = ""
    Private SavedLogoPath As String = ""
    Private SchoolInfoCompleted As Boolean = False
    Private complexStageChecks As New List(Of CheckBox)
    Private complexStageMinistryBoxes As New List(Of TextBox)
    Private complexStageNameBoxes As New List(Of TextBox)
    ''' <summary>
    ''' Keys compare without case, so the same stage name in different letter case maps to one
    ''' entry.
    ''' </summary>
    Private complexSelectedNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private rbStandalone As RadioButton
    Private rbComplex As RadioButton
    Private selectedEntityComplex As Boolean = False
    Private complexSelectedMinistry As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ComplexStageNames As String() = {
        "رياض أطفال",
        "الطفولة المبكرة",
        "الابتدائي",
        "المتوسط",
        "الثانوي"
    }
    Private txtDefaultCity As TextBox
    Private txtSchoolMapUrl As TextBox
    Private chkUseSchoolLocation As CheckBox
    Private chkEnableFingerprint As CheckBox
    Private lblLocationStatus As Label
    Private lblCityTitle As Label
    Private lblMapUrlTitle As Label
    Private lblWeatherLocationHint As Label
    Private picUseSchoolLocation As PictureBox
    ''' <summary>
    ''' Coordinates are kept as text and stay empty until a location is stored.
    ''' </summary>
    Private SavedLatitude As String = ""
    Private SavedLongitude As String = ""
    Private LocationCompleted As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Releases the designer container only on explicit disposal; the Finally makes sure the base
    ''' form is still disposed if that throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        suspendLayout()
        '
        'FrmFirstSetupWizard
        '
        autoScaleDimensions = New SizeF(7.0!, 16.0!)
        autoScaleMode = AutoScaleMode.Font
        clientSize = New Size(800, 450)
        name = "FrmFirstSetupWizard"
        text = "FrmFirstSetupWizard"
        resumeLayout(false)

    End Sub

    ''' <summary>
    ''' Clears every part of the OTP proof at once; with principalProof empty,
    ''' HasMatchingPrincipalProof returns False until a new proof is stored.
    ''' </summary>
    Private Sub ResetPrincipalOtpProof()
        principalProof = ""
        principalProofMobile = ""
        principalProofSchool = ""
        principalProofExpiresUtc = Date.MinValue
        principalCreationOperationId = ""
    End Sub

    ''' <summary>
    ''' Standalone mode defers to SecurityManager.HasUsers. Complex mode instead counts active users
    ''' whose role code is SCHOOL_ADMIN in the complex directory database and returns True when at
    ''' least one exists.
    ''' </summary>
    Private Function HasPrincipalSetupUser() As Boolean
        If Not IsComplexActivationForSetup() Then Return SecurityManager.HasUsers()
        ' Opening the connection can throw; nothing here catches it, so the caller receives the
        ' exception.
        Using c As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            c.Open()
            Using cmd As New SqlCommand("SELECT COUNT(1) FROM dbo.SystemUsers U INNER JOIN dbo.SystemRoles R ON R.RoleID=U.RoleID WHERE R.RoleCode=N'SCHOOL_ADMIN' AND U.IsActive=1", c)
                Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs an ordered series of guards before the first administrator may be created and returns
    ''' True only if all of them pass; on failure, reason receives a user-facing Arabic message.
    ''' Each guard returns at the first problem, so later queries never run against a database that
    ''' failed an earlier check.
    ''' </summary>
    Private Function CheckFirstAdminLocalDatabase(ByRef reason As String) As Boolean
        reason = ""
        Try
            ' Secondary devices are refused at once, before any connection is attempted.
            If ModuleConnection.IsSecondaryDevice Then reason = "إنشاء أول مدير مسموح من الجهاز الرئيسي فقط." : Return False

            Dim expectedDatabase = ModuleConnection.ActiveSchoolDatabase

            ' Complex activations check the complex directory connection against a fixed database
            ' name; standalone activations check the normal connection against the active school
            ' database name.
            Dim builder = New SqlConnectionStringBuilder(If(IsComplexActivationForSetup(), ModuleConnection.ComplexDirectoryConnectionString, ModuleConnection.ConnectionString))
            If IsComplexActivationForSetup() Then expectedDatabase = "WhatsAppSenderPro"
            ' An empty expected name, or a mismatch with the connection string's Initial Catalog,
            ' fails before connecting; the comparison ignores case.
            If String.IsNullOrWhiteSpace(expectedDatabase) OrElse
               Not String.Equals(builder.InitialCatalog, expectedDatabase, StringComparison.OrdinalIgnoreCase) Then
                reason = "اسم قاعدة المدرسة الحالية غير مطابق لاتصال SQL."
                Return False
            End If

            Using connection As New SqlConnection(builder.ConnectionString)
                connection.Open()
                ' Connection.Database reports the database the open session is actually using, so
                ' this confirms the server placed the session where the string asked.
                If Not String.Equals(connection.Database, expectedDatabase, StringComparison.OrdinalIgnoreCase) Then
                    reason = "الاتصال لا يشير إلى قاعدة بيانات المدرسة الحالية."
                    Return False
                End If

                ' Returns 1 only when all three tables exist as user tables; OBJECT_ID with type U
                ' does not match views or other objects of the same name.
                Using structureCmd As New SqlCommand(
                    "SELECT CASE WHEN OBJECT_ID(N'dbo.SystemUsers', N'U') IS NOT NULL " &
                    "AND OBJECT_ID(N'dbo.SystemRoles', N'U') IS NOT NULL " &
                    "AND OBJECT_ID(N'dbo.SchoolInfo', N'U') IS NOT NULL THEN 1 ELSE 0 END;", connection)
                    If Convert.ToInt32(structureCmd.ExecuteScalar()) <> 1 Then
                        reason = "جداول المدرسة أو المستخدمين غير مكتملة."
                        Return False
                    End If
                End Using

                Using roleCmd As New SqlCommand(
                    "SELECT COUNT(1) FROM dbo.SystemRoles WHERE RoleCode=N'SCHOOL_ADMIN' AND IsActive=1;", connection)
                    ' Exactly one active SCHOOL_ADMIN role is required; zero or duplicate rows
                    ' both fail.
                    If Convert.ToInt32(roleCmd.ExecuteScalar()) <> 1 Then
                        reason = "دور مدير المدرسة غير موجود أو غير مفعّل."
                        Return False
                    End If
                End Using

                ' Any user row, active or not, blocks creation, so the first-admin path only
                ' proceeds against an empty users table.
                Using schoolCmd As New SqlCommand("SELECT COUNT(1) FROM dbo.SystemUsers;", connection)
                    If Convert.ToInt32(schoolCmd.ExecuteScalar()) <> 0 Then
                        reason = "يوجد حساب مستخدم في قاعدة المدرسة؛ تم إيقاف إنشاء المدير الأول لمنع التكرار."
                        Return False
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            ' Any exception, including a failed connection, becomes a False result; reason gets
            ' only the exception type name, not its message.
            reason = "تعذر فحص قاعدة المدرسة: " & ex.GetType().Name
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when a proof exists, has not expired by UTC, was issued for exactly this mobile
    ''' (case-sensitive ordinal match), and belongs to the activated school code (case-insensitive).
    ''' The service must also still hold a valid session for that same school. After
    ''' ResetPrincipalOtpProof, the empty token and MinValue expiry fail the first test.
    ''' </summary>
    Private Function HasMatchingPrincipalProof(mobile As String) As Boolean
        Return principalProof <> "" AndAlso principalProofExpiresUtc > Date.UtcNow AndAlso
               String.Equals(principalProofMobile, mobile, StringComparison.Ordinal) AndAlso
               String.Equals(principalProofSchool, ActivatedSchoolCode, StringComparison.OrdinalIgnoreCase) AndAlso
               Zenletra7WhatsAppService.HasValidSchoolSession AndAlso
               String.Equals(Zenletra7WhatsAppService.CurrentSchoolCode, ActivatedSchoolCode, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Replaces the designer defaults with a fixed 780 by 500 borderless, right-to-left window;
    ''' setting MinimumSize and MaximumSize to ClientSize prevents resizing.
    ''' </summary>
    Private Sub FrmFirstSetupWizard_Load(sender As Object, e As EventArgs) Handles Me.Load

        suspendLayout()

        Text = "إعداد DRAVOVO"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.None

        ' With auto-scaling off, every child stays at the absolute pixel coordinates the build
        ' methods give it.
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        ClientSize = New Size(780, 500)
        MinimumSize = ClientSize
        MaximumSize = ClientSize
        BackColor = PageBack
        Font = New Font("Cairo", 8.5!, FontStyle.Regular)
        RightToLeft = RightToLeft.Yes
        ' Text reads right to left, but RightToLeftLayout stays off so X coordinates are not
        ' mirrored; right-side items are placed by computing positions from the panel width.
        RightToLeftLayout = False
        DoubleBuffered = True

        ' Panels stack vertically in this order: header from 0 to 88, step bar from 88 to 148,
        ' content from 148 to 455, leaving 45 pixels at the bottom.
        BuildHeader()
        BuildSteps()
        BuildContent()
        BuildFooter()

        resumeLayout(True)
    End Sub

    ''' <summary>
    ''' Runs once the form is visible: it rounds the window, starts security setup, then restores
    ''' saved progress to decide where the wizard opens.
    ''' </summary>
    Private Sub FrmFirstSetupWizard_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        CenterToScreen()

        RoundForm()
        ' Failures of InitializeSecurity are swallowed so the wizard still opens.
        Try
            SecurityManager.InitializeSecurity()
        Catch
        End Try

        Try
            LoadExistingSetupData()
            ' لا يدخل الجهاز البيئة التشغيلية إلا إذا اكتمل حساب المدير بنجاح.
            ' هذا الفحص يمنع تجاوز الخطوات وإظهار بيانات تشغيل قبل اكتمال الإعداد.
            If ActivationCompleted Then
                ' With activation and the administrator both done, setup counts as finished. The
                ' completed flag is written only when it is not already "1", and a failed write
                ' goes to the Catch below instead of closing with OK.
                If AdministratorCompleted Then

                    If getSystemSettingValue(SETTING_FIRST_SETUP_COMPLETED, "0") <> "1" AndAlso
                   Not saveSettingValue(SETTING_FIRST_SETUP_COMPLETED, "1") Then
                        Throw New InvalidOperationException("تعذر حفظ اكتمال الإعداد السابق.")
                    End If
                    DialogResult = DialogResult.OK
                    Close()
                    Return
                End If
                ' Activation is done but no administrator exists yet, so the wizard opens on the
                ' administrator step; Back cannot return to step 0 after activation.
                currentStep = 1
            End If
            updateSteps()
            showCurrentStep()
        Catch ex As Exception
            ' Any restore failure, including the settings write above, is reported and closes the
            ' form without setting DialogResult to OK.
            MessageBox.Show("تعذر استعادة إعداد DRAVOVO السابق:" & vbCrLf & ex.Message,
                            "DRAVOVO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the navy header: brand labels on the left, the welcome title right-aligned between x
    ''' 390 and 740, and custom close and minimize buttons for the borderless form.
    ''' </summary>
    Private Sub BuildHeader()

        pnlHeader = New Panel With {
            .Location = New Point(0, 0),
            .Size = New Size(780, 88),
            .BackColor = Navy
        }

        Controls.Add(pnlHeader)

        Dim lblTitle As New Label With {
            .Text = "DRAVOVO",
            .Location = New Point(34, 18),
            .Size = New Size(160, 30),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.White,
            .Font = New Font("Cairo", 13, FontStyle.Bold)
        }

        Dim lblSubTitle As New Label With {
            .Text = "منصة المدرسة الذكية",
            .Location = New Point(34, 47),
            .Size = New Size(190, 22),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(200, 214, 232),
            .Font = New Font("Cairo", 7.2!, FontStyle.Regular)
        }

        Dim lblHeaderTitle As New Label With {
            .Text = "مرحبًا بك في DRAVOVO",
            .Location = New Point(390, 13),
            .Size = New Size(350, 38),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Color.White,
            .Font = New Font("Cairo", 15, FontStyle.Bold)
        }

        Dim lblHeaderSub As New Label With {
            .Text = "سنقوم بإعداد مدرستك خلال خطوات بسيطة",
            .Location = New Point(390, 49),
            .Size = New Size(350, 25),
            .TextAlign = ContentAlignment.MiddleRight,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Color.FromArgb(205, 217, 234),
            .Font = New Font("Cairo", 7.5!, FontStyle.Regular)
        }

        ' Placed at the top-left corner; because RightToLeftLayout is off, these coordinates are
        ' used as given.
        Dim btnCloseHeader As New Button With {
            .Text = "×",
            .Location = New Point(5, 3),
            .Size = New Size(25, 23),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 11),
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        btnCloseHeader.FlatAppearance.BorderSize = 0
        ' Hovering turns the close button red; the minimize button keeps the default hover colour.
        btnCloseHeader.FlatAppearance.MouseOverBackColor = Color.FromArgb(190, 50, 55)
        AddHandler btnCloseHeader.Click, AddressOf SetupCloseButton_Click

        Dim btnMinimizeHeader As New Button With {
            .Text = "—",
            .Location = New Point(31, 3),
            .Size = New Size(25, 23),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Transparent,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 8),
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        btnMinimizeHeader.FlatAppearance.BorderSize = 0
        AddHandler btnMinimizeHeader.Click, AddressOf SetupMinimizeButton_Click

        pnlHeader.Controls.Add(lblTitle)
        pnlHeader.Controls.Add(lblSubTitle)
        pnlHeader.Controls.Add(lblHeaderTitle)
        pnlHeader.Controls.Add(lblHeaderSub)
        pnlHeader.Controls.Add(btnCloseHeader)
        pnlHeader.Controls.Add(btnMinimizeHeader)

    End Sub

    ''' <summary>
    ''' The step bar starts as an empty white strip; UpdateSteps fills it each time the step
    ''' changes.
    ''' </summary>
    Private Sub BuildSteps()

        pnlSteps = New Panel With {
            .Location = New Point(0, 88),
            .Size = New Size(780, 60),
            .BackColor = Color.White
        }

        Controls.Add(pnlSteps)

    End Sub

    ''' <summary>
    ''' Complex activations rename steps 1 and 2 to complex administrator and complex stages; every
    ''' other index uses StepNames.
    ''' </summary>
    Private Function GetSetupStepName(index As Integer) As String
        If IsComplexActivationForSetup() Then
            Select Case index
                Case 1
                    Return "مدير المجمع"
                Case 2
                    Return "مراحل المجمع"
            End Select
        End If
        Return stepNames(index)
    End Function

    ''' <summary>
    ''' Rebuilds the step bar from scratch. Old items and their fonts are disposed, one panel per
    ''' step is laid out right to left with a caption and an underline coloured by progress, and
    ''' then Back and Next are updated.
    ''' </summary>
    Private Sub UpdateSteps()

        ClearAndDisposeChildren(pnlSteps)

        Dim rightMargin As Integer = 25
        ' With the 780 pixel bar and 25 pixel margins, each of the five items is (780 - 50) \ 5 =
        ' 146 pixels wide.
        Dim itemWidth As Integer = (pnlSteps.Width - rightMargin * 2) \ stepNames.Length

        For i As Integer = 0 To stepNames.Length - 1

            ' Step 0 sits at the right: for i = 0, x = 780 - 25 - 146 = 609; for i = 4, x = 780 -
            ' 25 - 730 = 25.
            Dim x As Integer = pnlSteps.Width - rightMargin - ((i + 1) * itemWidth)

            Dim itemPanel As New Panel With {
                .Location = New Point(x, 0),
                .Size = New Size(itemWidth, 60),
                .BackColor = Color.White
            }

            Dim lblStep As New Label With {
                .Text = GetSetupStepName(i),
                .Location = New Point(2, 5),
                .Size = New Size(itemWidth - 4, 35),
                .TextAlign = ContentAlignment.MiddleCenter,
                .RightToLeft = RightToLeft.Yes,
                .BackColor = Color.White
            }

            ' The underline is 50 pixels narrower than its item but at least 55 wide; for a 146
            ' pixel item it is 96 wide, starting at left 25.
            Dim lineWidth As Integer = Math.Max(55, itemWidth - 50)

            Dim lineLeft As Integer = (itemWidth - lineWidth) \ 2

            Dim linePanel As New Panel With {
                .Location = New Point(lineLeft, 44),
                .Size = New Size(lineWidth, 3)
            }

            ' Completed steps get a green line, the current step a navy line and a larger bold
            ' caption, and later steps a pale line.
            If i < CurrentStep Then
                lblStep.ForeColor = Color.FromArgb(60, 70, 82)
                lblStep.Font = New Font("Cairo", 7.5!, FontStyle.Bold)
                linePanel.BackColor = Green
            ElseIf i = CurrentStep Then
                lblStep.ForeColor = Navy
                lblStep.Font = New Font("Cairo", 8.0!, FontStyle.Bold)
                linePanel.BackColor = Navy
            Else
                lblStep.ForeColor = Color.FromArgb(100, 108, 120)
                lblStep.Font = New Font("Cairo", 7.4!, FontStyle.Regular)
                linePanel.BackColor = FutureLine
            End If

            itemPanel.Controls.Add(lblStep)
            itemPanel.Controls.Add(linePanel)
            pnlSteps.Controls.Add(itemPanel)

        Next

        ' Back stays disabled while busy, and once activation is complete it cannot go below step
        ' 1, so the activation step stays locked after success.
        If btnBack IsNot Nothing Then btnBack.Enabled = CurrentStep > If(ActivationCompleted, 1, 0) AndAlso Not IsBusy
        If btnNext IsNot Nothing Then
            If CurrentStep = StepNames.Length - 1 Then
                btnNext.Text = "بدء الاستخدام"
            Else
                ' On step 0, a standalone entity in recovery mode shows an OTP recovery caption
                ' instead of the usual Next caption.
                btnNext.Text = If(CurrentStep = 0 AndAlso standaloneRecoveryMode AndAlso Not selectedEntityComplex, "استعادة عبر OTP", "التالي")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The content area covers x 0 to 780 and y 148 to 455; every step card is placed inside it.
    ''' </summary>
    Private Sub BuildContent()

        pnlContent = New Panel With {
            .Location = New Point(0, 148),
            .Size = New Size(780, 307),
            .BackColor = PageBack
        }

        Controls.Add(pnlContent)

    End Sub

    ''' <summary>
    ''' Clears and disposes the previous step's controls, builds the card for CurrentStep, then
    ''' refreshes the step bar so captions and button states match. An index outside 0 to 4 leaves
    ''' the content empty.
    ''' </summary>
    Private Sub ShowCurrentStep()

        ClearAndDisposeChildren(pnlContent)

        Select Case currentStep
            Case 0
                showActivationStep()
            Case 1
                showAdministratorStep()
            Case 2
                showSchoolInfoStep()
            Case 3
                showLocationAndSystemsStep()
            Case 4
                showReviewStep()
        End Select

        updateSteps()

    End Sub
    ''' <summary>
    ''' Every step card is 724 by 287 at (28, 10), leaving 28 pixels on each side and 10 above and
    ''' below inside the 780 by 307 content panel.
    ''' </summary>
    Private Function CreateCard() As Panel

        Dim card As New Panel With {
            .Location = New Point(28, 10),
            .Size = New Size(724, 287),
            .BackColor = Color.White
        }

        AddHandler card.Paint,
        Sub(s, e)
            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' Inset by half a pixel so the one-pixel border pen lands on whole pixels instead of
            ' spreading across two.
            Dim rect As New RectangleF(0.5F, 0.5F, card.Width - 1.0F, card.Height - 1.0F)

            ' Passes 26 to CreateRoundedRectPath for the corner rounding; the path, brush and pen
            ' are disposed after every paint.
            Using path = CreateRoundedRectPath(rect, 26),
                  brush As New SolidBrush(Color.White),
                  pen As New Pen(CardBorder, 1)

                g.FillPath(brush, path)
                g.DrawPath(pen, path)
            End Using
        End Sub

        Return card
    End Function

    ''' <summary>
    ''' Shared look for step inputs: 28 pixels high, centred right-to-left text and a flat border;
    ''' password True masks input with the system password character.
    ''' </summary>
    Private Function CreateSetupTextBox(x As Integer, y As Integer, width As Integer, Optional password As Boolean = False) As TextBox
        Dim txt As New TextBox With {
            .Location = New Point(x, y),
            .Size = New Size(width, 28),
            .Font = New Font("Cairo", 8.3!, FontStyle.Regular),
            .TextAlign = HorizontalAlignment.Center,
            .RightToLeft = RightToLeft.Yes,
            .BorderStyle = BorderStyle.FixedSingle
        }
        If password Then txt.UseSystemPasswordChar = True
        Return txt
    End Function

    ''' <summary>
    ''' Disposes every child of host along with the fonts set on those children; the host's own font
    ''' is left alone. Fonts are collected first, while the tree is intact, and the controls are
    ''' copied to an array because clearing and disposing would change the collection being looped
    ''' over.
    ''' </summary>
    Private Sub ClearAndDisposeChildren(host As Control)
        Dim fonts As New List(Of Font)
        CollectLocalFonts(host, fonts)
        Dim items(host.Controls.Count - 1) As Control
        host.Controls.CopyTo(items, 0)
        host.Controls.Clear()
        For Each ctl As Control In items
            ctl.Dispose()
        Next
        For Each f As Font In fonts
            f.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' A child that inherits its font returns the same Font object as its parent, so only fonts set
    ''' explicitly are gathered. Contains stops a font shared by several controls from being
    ''' disposed twice, and the recursion walks nested panels depth-first.
    ''' </summary>
    Private Sub CollectLocalFonts(parent As Control, fonts As List(Of Font))
        For Each ctl As Control In parent.Controls
            If ctl.Font IsNot parent.Font AndAlso Not fonts.Contains(ctl.Font) Then fonts.Add(ctl.Font)
            CollectLocalFonts(ctl, fonts)
        Next
    End Sub

    ''' <summary>
    ''' Standard field caption: 22 pixels high, centred, bold navy text.
    ''' </summary>
    Private Function CreateSetupLabel(text As String, x As Integer, y As Integer, width As Integer) As Label
        Return New Label With {
            .Text = text,
            .Location = New Point(x, y),
            .Size = New Size(width, 22),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 7.6!, FontStyle.Bold)
        }
    End Function

    ''' <summary>
    ''' Builds the activation card with entity-type radio buttons, the ministry or complex
    ''' activation number, the activation code and a status line. An installer complex code forces
    ''' complex mode, and a completed activation is shown read-only.
    ''' </summary>
    Private Sub ShowActivationStep()
        Dim complexInstaller = GetInstallerComplexCode() <> ""
        ' Only ever sets complex mode, never clears it; without an installer code the earlier
        ' choice stays.
        If complexInstaller Then selectedEntityComplex = True
        Dim card = CreateCard()

        Dim lblTitle As New Label with {
            .Text = "تفعيل منصة DRAVOVO",
            .Location = New Point(110, 18),
            .Size = New Size(504, 34),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = Navy,
            .Font = New Font("Cairo", 13, FontStyle.Bold)
        }

        Dim lblDescription As New Label With {
            .Text = "اختر نوع الجهة ثم أدخل رقم التفعيل وكود التفعيل",
            .Location = New Point(110, 50),
            .Size = New Size(504, 25),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 7.5!)
        }

        Dim ministryLabel = CreateSetupLabel("الرقم الوزاري / رقم تفعيل المجمع", 192, 113, 340)
        txtMinistryNumber = CreateSetupTextBox(192, 136, 340)
        ' Re-entering the step keeps the code that was already activated.
        If ActivatedSchoolCode <> "" Then txtMinistryNumber.Text = ActivatedSchoolCode

        Dim activationCodeLabel = CreateSetupLabel("كود التفعيل", 192, 172, 340)
        txtActivationCode = CreateSetupTextBox(192, 194, 340)

        lblActivationStatus = New Label With {
            .Location = New Point(110, 235),
            .Size = New Size(504, 30),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .ForeColor = MutedText,
            .Font = New Font("Cairo", 7.1!)
        }

        ' After activation the inputs are locked, and the code box shows a fixed mask instead of
        ' the real code.
        If ActivationCompleted Then
            lblActivationStatus.Text = "✓ تم تفعيل المنصة" & If(ActivatedSchoolName <> "", " - " & ActivatedSchoolName, "")
            lblActivationStatus.ForeColor = Green
            txtMinistryNumber.Enabled = False
            txtActivationCode.Text = "••••••••"
            txtActivationCode.Enabled = False
        Else
            lblActivationStatus.Text = "سيتم التحقق من البيانات عند الضغط على «التالي»"
        End If

        rbStandalone = New RadioButton With {.text = "مدرسة مستقلة", .Location = New Point(380, 80), .Size = New Size(155, 28), .RightToLeft = RightToLeft.Yes, .Font = New Font("Cairo", 8, FontStyle.Bold), .checked = Not selectedEntityComplex}
        rbComplex = New RadioButton With {.text = "مجمع مدرسي", .Location = New Point(195, 80), .Size = New Size(155, 28), .RightToLeft = RightToLeft.Yes, .Font = New Font("Cairo", 8, FontStyle.Bold), .checked = selectedEntityComplex}
        ' Switching fires CheckedChanged on both buttons, but only the newly checked one acts;
        ' UpdateSteps then renames steps 1 and 2 and updates the Next caption. The initial Checked
        ' values are set before the handlers are attached, so building the card does not fire
        ' them.
        AddHandler rbStandalone.CheckedChanged, Sub(sender As Object, e As EventArgs)
                                                    If rbStandalone.Checked Then
                                                        selectedEntityComplex = False
                                                        UpdateSteps()
                                                    End If
                                                End Sub
        AddHandler rbComplex.CheckedChanged, Sub(sender As Object, e As EventArgs)
                                                 If rbComplex.Checked Then
                                                     selectedEntityComplex = True
                                                     UpdateSteps()
                                                 End If
                                             End Sub
        ' بعد التفعيل لا يعاد فتح نوع المنصة بشكل يسمح بتغيير الوضع العملي.
        If ActivationCompleted Then
            rbStandalone.Enabled = False
            rbComplex.Enabled = False
        End If
        ' Forcing rbComplex.Checked here runs its handler, which keeps complex selected and
        ' redraws the bar; the standalone option is then hidden and both buttons disabled.
        If complexInstaller Then
            rbStandalone.Visible = False
            rbStandalone.Enabled = False
            rbComplex.Checked = True
            rbComplex.Enabled = False
        End If

        ' The login link appears only for an entity without an installer code that is not yet
        ' activated; the status label moves up to y 220 to make room for the link at y 252.
        If Not complexInstaller AndAlso Not ActivationCompleted Then
            Dim lnkLogin As New LinkLabel()
            lnkLogin.SetBounds(168, 252, 390, 27)
            lnkLogin.TextAlign = ContentAlignment.MiddleCenter
            lnkLogin.RightToLeft = RightToLeft.Yes
            lnkLogin.Font = New Font("Cairo", 8, FontStyle.Bold)
            lnkLogin.LinkColor = Color.FromArgb(0, 116, 88)
            lnkLogin.LinkBehavior = LinkBehavior.HoverUnderline
            lblActivationStatus.SetBounds(110, 220, 504, 28)

            ' The link text depends on recovery mode and is set once when the card is built.
            Dim loginPrompt As Action = Sub()
                                            lnkLogin.Text = If(standaloneRecoveryMode, "لديك دخول سابق في هذا الجهاز؟ سجّل الدخول لإكمال إعداد الحساب", "هل لديك بالفعل دخول للبرنامج؟ قم بتسجيل الدخول")
                                        End Sub
            AddHandler lnkLogin.LinkClicked, Sub() ShowStandaloneLoginForm()
            card.Controls.Add(lnkLogin)
            loginPrompt()
        End If

        ' Nothing shows until the filled card is added to pnlContent at the end.
        card.Controls.Add(rbStandalone)
        card.Controls.Add(rbComplex)
        card.Controls.Add(lblTitle)
        card.Controls.Add(lblDescription)
        card.Controls.Add(ministryLabel)
        card.Controls.Add(txtMinistryNumber)
        card.Controls.Add(activationCodeLabel)
        card.Controls.Add(txtActivationCode)
        card.Controls.Add(lblActivationStatus)

        pnlContent.Controls.Add(card)

    End Sub

End Class
