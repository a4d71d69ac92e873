' Holds the data shapes, a rounded card control, schema probes and banner styling that this part
' of the user control uses to send attendance notifications to students over WhatsApp and SMS. The
' recipient, template, provider, result and log classes carry per-student data and per-send
' outcomes between the sending steps. RoundedPanel draws the cards whose colours
' UpdateAttendanceModeBanner recolours according to attendanceNotificationMode and
' attendanceNotificationType. The SQL helpers check INFORMATION_SCHEMA before other code relies on
' a table or column.
Imports ClosedXML.Excel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting


Partial Public Class UC_SendUnifiedMessage
    Inherits System.Windows.Forms.UserControl

#Region "0-1 ││ Primary Controls + Private Fields + Shared Classes + Constructor"

    ' =============================
    ' Primary Controls
    ' =============================

    ' =============================
    ' Private Fields
    ' =============================

    ' =============================
    ' Shared Classes
    ' =============================
    Public Class AttendanceRecipient
        ''' <summary>
        ''' Public recipient record with the same properties as the private SelectedStudentInfo, so
        ''' callers outside the control can pass attendance rows in.
        ''' </summary>
        Public Property ServerStudentId As Integer
        Public Property StudentName As String
        Public Property MobileNumber As String
        Public Property NationalID As String
        Public Property GradeName As String
        Public Property ClassName As String
        Public Property AttendanceDate As Date
        Public Property AttendanceStatus As String
        Public Property FirstPunchTime As Date?
        Public Property LateMinutes As Integer
        Public Property SchoolName As String
    End Class

    ''' <summary>
    ''' ToString returns DisplayName, so a ComboBox holding these items shows that text while the
    ''' template ID, body and approval flag travel with the selection.
    ''' </summary>
    Private Class TemplateComboItem
        Public Property TemplateID As Integer
        Public Property TemplateName As String
        Public Property DisplayName As String
        Public Property MessageBody As String
        Public Property LanguageCode As String
        Public Property IsApproved As Boolean

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    ''' <summary>
    ''' Totals for one WhatsApp batch; FailureDetails starts empty so failure text can be appended
    ''' to it without a null check.
    ''' </summary>
    Private Class UnifiedWhatsAppSendSummary
        Public SuccessCount As Integer
        Public FailedCount As Integer
        Public FailureDetails As String = ""
    End Class

    ''' <summary>
    ''' Outcome of a single WhatsApp API call; the string fields start empty, so a result can be
    ''' read even where a field was never set.
    ''' </summary>
    Private Class WhatsAppApiSendResult
        Public Success As Boolean
        Public MessageID As String = ""
        Public ResponseText As String = ""
        Public FailureReason As String = ""
    End Class

    ''' <summary>
    ''' Holds one student's send outcome, message ID and raw response until it is logged.
    ''' </summary>
    Private Class WhatsAppPendingLog
        Public Student As SelectedStudentInfo
        Public MessageBody As String = ""
        Public IsSuccess As Boolean
        Public MessageID As String = ""
        Public MetaResponse As String = ""
        Public FailureReason As String = ""
    End Class

    ''' <summary>
    ''' Settings for one SMS provider; AuthType is kept alongside the Username, ApiKey and ApiSecret
    ''' credential fields.
    ''' </summary>
    Private Class UnifiedSmsProviderConfig
        Public ProviderID As Integer
        Public ProviderCode As String = ""
        Public ProviderName As String = ""
        Public ApiSendUrl As String = ""
        Public Username As String = ""
        Public ApiKey As String = ""
        Public ApiSecret As String = ""
        Public SenderName As String = ""
        Public AuthType As String = ""
    End Class

    Private Class UnifiedSmsSendSummary
        Public SuccessCount As Integer
        Public FailedCount As Integer
        Public FailureDetails As String = ""
    End Class

    ''' <summary>
    ''' SMS counterpart of WhatsAppPendingLog; it stores the provider name instead of a message ID
    ''' and response.
    ''' </summary>
    Private Class SmsPendingLog
        Public Student As SelectedStudentInfo
        Public MessageBody As String = ""
        Public IsSuccess As Boolean
        Public ProviderName As String = ""
        Public FailureReason As String = ""
    End Class

    Private Class SelectedStudentInfo
        Public Property ServerStudentId As Integer
        Public Property StudentName As String
        Public Property MobileNumber As String
        Public Property NationalID As String
        Public Property GradeName As String
        Public Property ClassName As String
        Public Property AttendanceDate As Date
        Public Property AttendanceStatus As String
        ''' <summary>
        ''' Nullable, so a student with no recorded punch time is held as Nothing rather than a
        ''' default date.
        ''' </summary>
        Public Property FirstPunchTime As Date?
        Public Property LateMinutes As Integer
        Public Property SchoolName As String
    End Class

    ''' <summary>
    ''' Success defaults to False, so a result is a failure until it is marked otherwise.
    ''' </summary>
    Private Class UploadAttachmentResult
        Public Property Success As Boolean = False
        Public Property Message As String = ""
        Public Property FileUrl As String = ""
        Public Property AttachmentType As String = ""
        Public Property SavedFileName As String = ""
        Public Property OriginalFileName As String = ""
        Public Property ContentType As String = ""
        Public Property SizeBytes As Long = 0
    End Class

    ''' <summary>
    ''' Panel that paints its own rounded rectangle; Radius, FillColor and LineColor are read on
    ''' every paint.
    ''' </summary>
    Private Class RoundedPanel
        Inherits Panel

        Public Property Radius As Integer = 14
        Public Property FillColor As Color = Color.White
        Public Property LineColor As Color = Color.FromArgb(220, 225, 235)

        Public Sub New(ByVal radiusValue As Integer, ByVal fill As Color, ByVal border As Color)
            Radius = radiusValue
            FillColor = fill
            LineColor = border
            ' A transparent BackColor with UserPaint lets the parent show through the corners that
            ' fall outside the rounded path.
            BackColor = Color.Transparent
            DoubleBuffered = True
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.UserPaint, True)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' The rectangle is inset by one pixel and shrunk by three, so the 1.2-pixel border is
            ' not clipped; for a 100x50 panel it is (1,1,97,47). Math.Max keeps the size at least
            ' 1 on very small panels.
            Dim r As New Rectangle(1, 1, Math.Max(1, Width - 3), Math.Max(1, Height - 3))

            Using path As Drawing2D.GraphicsPath = BuildPath(r, Radius)
                Using b As New SolidBrush(FillColor)
                    e.Graphics.FillPath(b, path)
                End Using

                Using p As New Pen(LineColor, 1.2F)
                    e.Graphics.DrawPath(p, path)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Joins four quarter arcs of diameter 2*radius clockwise from the top-left corner;
        ''' CloseFigure adds the straight sides. With Radius 14 each corner arc sits in a 28x28 box.
        ''' </summary>
        Private Function BuildPath(ByVal rect As Rectangle, ByVal radius As Integer) As Drawing2D.GraphicsPath
            Dim path As New Drawing2D.GraphicsPath()
            Dim d As Integer = radius * 2

            path.AddArc(rect.X, rect.Y, d, d, 180, 90)
            path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
            path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
            path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
            path.CloseFigure()

            Return path
        End Function
    End Class

#End Region

#Region "2-2 │ SQL / Data Access"

    ''' <summary>
    ''' Matches by table name alone across every schema, and needs con to be open, because
    ''' ExecuteScalar throws on a closed connection.
    ''' </summary>
    Private Function SqlTableExists(ByVal con As SqlConnection, ByVal tableName As String) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @TableName"
        Using cmd As New SqlCommand(sql, con)
            cmd.Parameters.AddWithValue("@TableName", tableName)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Same name-only lookup as SqlTableExists, narrowed to one column of that table.
    ''' </summary>
    Private Function SqlColumnExists(ByVal con As SqlConnection, ByVal tableName As String, ByVal columnName As String) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @TableName AND COLUMN_NAME = @ColumnName"
        Using cmd As New SqlCommand(sql, con)
            cmd.Parameters.AddWithValue("@TableName", tableName)
            cmd.Parameters.AddWithValue("@ColumnName", columnName)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

#End Region

#Region "2-6 │ ComboBox / UI Helpers"

    ''' <summary>
    ''' Exits early while the banner controls are not yet created. Outside attendance mode it only
    ''' hides the banner; otherwise it picks title, hint and colours from the trimmed notification
    ''' type.
    ''' </summary>
    Private Sub UpdateAttendanceModeBanner()
        If pnlAttendanceModeBanner Is Nothing OrElse lblAttendanceModeBannerTitle Is Nothing OrElse lblAttendanceModeBannerHint Is Nothing Then Exit Sub

        If Not attendanceNotificationMode Then
            pnlAttendanceModeBanner.Visible = False
            Exit Sub
        End If

        pnlAttendanceModeBanner.Visible = True

        Dim title As String = ""
        Dim hint As String = ""
        Dim cardFill As Color = Color.FromArgb(236, 245, 255)
        Dim cardBorder As Color = Color.FromArgb(185, 205, 240)
        Dim accent As Color = Me.Blue
        Dim pagePanelFill As Color = Color.White
        Dim pagePanelBorder As Color = Me.SoftBorder

        Select Case attendanceNotificationType.Trim
            Case "متأخر"
                ' In the late-arrival step, an empty selection changes the wording to say there
                ' are no late cases, while the orange colours stay the same.
                If selectedStudents.Count = 0 Then
                    title = "لا توجد حالات تأخر جاهزة للإرسال"
                    hint = "يمكنك الرجوع للمراجعة دون تكرار إرسال الغياب، أو إنهاء المعالج إذا لم توجد حالات تأخر."
                Else
                    title = "أنت الآن في شاشة إرسال إشعارات التأخر"
                    hint = "هذه الخطوة الأخيرة؛ راجع الرسالة ثم أرسلها إلى الطلاب المتأخرين."
                End If
                cardFill = Color.FromArgb(255, 244, 230)
                cardBorder = Color.FromArgb(245, 196, 120)
                accent = Color.FromArgb(205, 95, 0)
                pagePanelFill = Color.FromArgb(255, 251, 246)
                pagePanelBorder = Color.FromArgb(241, 157, 64)
            Case "غائب"
                title = "أنت الآن في شاشة إرسال إشعارات الغياب"
                hint = "بعد إرسال الغياب سينتقل المعالج تلقائيًا إلى خطوة إرسال التأخر."
                cardFill = Color.FromArgb(255, 236, 236)
                cardBorder = Color.FromArgb(235, 170, 170)
                accent = Color.FromArgb(185, 45, 45)
                pagePanelFill = Color.FromArgb(255, 248, 248)
                pagePanelBorder = Color.FromArgb(220, 105, 105)
            ' Any other type keeps the default white fill and SoftBorder for the message and
            ' summary cards and changes only the banner colours.
            Case Else
                title = "أنت الآن في شاشة إرسال إشعارات الحضور"
                hint = "راجع العنوان ونص الرسالة ثم أكمل عملية الإرسال."
                cardFill = Color.FromArgb(236, 245, 255)
                cardBorder = Color.FromArgb(185, 205, 240)
                accent = Me.Blue
        End Select

        ' TryCast lets the banner be either a RoundedPanel or a plain Panel; the plain one falls
        ' back to BackColor.
        Dim bannerCard = TryCast(pnlAttendanceModeBanner, RoundedPanel)
        If bannerCard IsNot Nothing Then
            bannerCard.FillColor = cardFill
            bannerCard.LineColor = cardBorder
            ' Setting FillColor and LineColor does not repaint by itself, so Invalidate is needed
            ' for the new colours to appear.
            bannerCard.Invalidate()
        Else
            pnlAttendanceModeBanner.BackColor = cardFill
        End If

        Dim msgCard = TryCast(pnlMessageCard, RoundedPanel)
        If msgCard IsNot Nothing Then
            msgCard.FillColor = pagePanelFill
            msgCard.LineColor = pagePanelBorder
            msgCard.Invalidate()
        End If

        Dim sumCard = TryCast(pnlSummaryCard, RoundedPanel)
        If sumCard IsNot Nothing Then
            sumCard.FillColor = pagePanelFill
            sumCard.LineColor = pagePanelBorder
            sumCard.Invalidate()
        End If

        ' Controls(name) looks up a direct child by its Name and returns Nothing when none
        ' matches, so a missing title label is skipped.
        Dim msgTitle = If(pnlMessageCard IsNot Nothing, TryCast(pnlMessageCard.Controls("lblMessageTitle"), Label), Nothing)
        If msgTitle IsNot Nothing Then msgTitle.ForeColor = accent

        Dim sumTitle = If(pnlSummaryCard IsNot Nothing, TryCast(pnlSummaryCard.Controls("lblSummaryTitle"), Label), Nothing)
        If sumTitle IsNot Nothing Then sumTitle.ForeColor = accent

        lblAttendanceModeBannerTitle.Text = title
        lblAttendanceModeBannerTitle.ForeColor = accent
        lblAttendanceModeBannerHint.Text = hint
        ' The hint keeps one fixed grey in every mode, so only the title carries the accent
        ' colour.
        lblAttendanceModeBannerHint.ForeColor = Color.FromArgb(90, 100, 115)
    End Sub

#End Region

End Class
