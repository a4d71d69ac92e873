Imports System.Drawing.Printing
Imports System.Globalization
Imports System.Windows.Forms.Layout

Partial Public Class FrmMessageLogs
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the export text for one cell, looked up by column name, so the row's cells must
    ''' carry the same column names as the grid. Phone, channel and status columns are translated;
    ''' every other column keeps its formatted grid text.
    ''' </summary>
    Private Function GetPdfCellValue(row As DataGridViewRow, col As DataGridViewColumn) As String
        Try

            ' A cell with no value gives an empty string, so blank cells export as empty rather
            ' than as a literal word.
            If row.Cells(col.Name).Value Is Nothing Then
                Return ""
            End If


            ' FormattedValue is used rather than Value so any grid cell format, such as the SentAt
            ' date pattern, carries into the export.
            Dim value As String = row.Cells(col.Name).FormattedValue.ToString()


            If col.Name = "PhoneNumber" Then
                Return FormatPhoneForDisplay(value)
            End If


            ' The three WhatsApp spellings collapse to one label; a channel value outside the
            ' listed ones falls through and is exported unchanged.
            If col.Name = "SendChannel" Then
                If value.Equals("WhatsApp", StringComparison.OrdinalIgnoreCase) OrElse
               value.Equals("WhatsApp Web", StringComparison.OrdinalIgnoreCase) OrElse
               value.Equals("WhatsApp Cloud", StringComparison.OrdinalIgnoreCase) Then
                    Return "WhatsApp"
                ElseIf value.Equals("SMS", StringComparison.OrdinalIgnoreCase) Then
                    Return "SMS"
                ElseIf value.Equals("AppNotification", StringComparison.OrdinalIgnoreCase) Then
                    Return "إشعار"
                End If
            End If


            ' These two returned strings are the same as the non-default status filter items, so
            ' the export and the filter show identical wording; any other status passes through
            ' unchanged.
            If col.Name = "MessageStatus" Then
                If value.Equals("accepted", StringComparison.OrdinalIgnoreCase) Then
                    Return "تم الإرسال"
                ElseIf value.Equals("failed", StringComparison.OrdinalIgnoreCase) Then
                    Return "فشل الإرسال"
                End If
            End If


            ' Reached for every column without a mapping, and for mapped columns whose value
            ' matched none of the known spellings.
            Return value
        Catch ex As Exception
            ' Any failure while reading or formatting the cell, such as a missing column name,
            ' yields an empty string so one bad cell does not stop the whole export.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the whole form surface in code: a top bar of filters and statistics docked over a
    ''' grid container that fills the rest. Existing designer controls such as btnRefresh, dgvLogs
    ''' and the date pickers are reused and re-parented, not recreated.
    ''' </summary>
    Private Sub BuildMessageLogsLayout()
        ' Clearing first detaches every designer-placed control so each can be added again to its
        ' new parent panel without two copies being laid out.
        Controls.Clear()

        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.None
        ' Right-to-left with mirrored layout makes docking and child order run from the right
        ' edge, matching the Arabic labels.
        RightToLeft = RightToLeft.Yes
        RightToLeftLayout = True

        Dim root As New Panel With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White
    }

        Dim pnlTop As New Panel With {
        .Dock = DockStyle.Top,
        .Height = 126,
        .BackColor = Color.White,
        .Padding = New Padding(8)
    }

        ' Draws a single light separator at the bottom pixel row (Height - 1) of the top bar;
        ' drawing at Height would fall just outside the visible area.
        AddHandler pnlTop.Paint,
        Sub(sender, e)
            Using linePen As New Pen(Color.FromArgb(218, 224, 232))
            e.Graphics.DrawLine(
                linePen,
                0,
                pnlTop.Height - 1,
                pnlTop.Width,
                pnlTop.Height - 1
            )
            End Using
        End Sub


        ' Both visible buttons share StyleLogButton, so only their text, size and colour differ
        ' here.
        btnRefresh.Text = "تحديث"
        btnRefresh.Visible = True
        btnRefresh.Size = New Size(92, 30)
        StyleLogButton(
        btnRefresh,
        Color.FromArgb(78, 123, 184)
    )

        btnClearFilters.Text = "مسح"
        btnClearFilters.Visible = True
        btnClearFilters.Size = New Size(92, 30)
        StyleLogButton(
        btnClearFilters,
        Color.FromArgb(96, 106, 116)
    )


        ' The search and close buttons stay on the form's field list but are hidden, so code that
        ' still refers to them keeps working without showing them.
        btnSearchLogs.Visible = False
        btnClose.Visible = False
        pnlTop.Controls.Add(btnRefresh)
        pnlTop.Controls.Add(btnClearFilters)
        ' All three channel boxes start checked, so GetSelectedChannels returns all three channels
        ' until the user unticks one.
        chkFilterWhatsApp =
        CreateChannelFilterCheckBox(
            "WhatsApp",
            True
        )

        chkFilterSMS =
        CreateChannelFilterCheckBox(
            "SMS",
            True
        )

        chkFilterAppNotification =
        CreateChannelFilterCheckBox(
            "إشعار",
            True
        )


        ' All three boxes share one handler, so toggling any channel restarts the same live-search
        ' timer.
        AddHandler chkFilterWhatsApp.CheckedChanged,
            AddressOf ChannelFilterChanged

        AddHandler chkFilterSMS.CheckedChanged,
            AddressOf ChannelFilterChanged

        AddHandler chkFilterAppNotification.CheckedChanged,
            AddressOf ChannelFilterChanged


        ' This loop runs after CreateChannelFilterCheckBox and overrides its 135x28 size and
        ' size-9 font with 104x24 and 7.8, so these values are what the user actually sees.
        For Each chk As CheckBox In
            {
                chkFilterWhatsApp,
                chkFilterSMS,
                chkFilterAppNotification
            }

            chk.AutoSize = False
            chk.Size =
                New Size(104, 24)

            chk.Font =
                New Font(
                    "Cairo",
                    7.8,
                    FontStyle.Bold
                )

            chk.ForeColor =
                Color.FromArgb(
                    35,
                    45,
                    65
                )

            chk.BackColor =
                Color.White
            chk.RightToLeft =
                RightToLeft.Yes


            chk.CheckAlign =
                ContentAlignment.MiddleRight


            chk.TextAlign =
                ContentAlignment.MiddleRight
            chk.Cursor =
                Cursors.Hand

            pnlTop.Controls.Add(chk)
        Next
        ' ===============================
        ' العناوين في أعلى فلاتر البحث
        ' ===============================
        Dim lblFromDate As New Label With {
        .Text = "من تاريخ",
        .AutoSize = False,
        .Font = New Font("Cairo", 7.1, FontStyle.Bold),
        .ForeColor = Color.FromArgb(105, 115, 130),
        .TextAlign = ContentAlignment.MiddleCenter
    }

        Dim lblToDate As New Label With {
        .Text = "إلى تاريخ",
        .AutoSize = False,
        .Font = New Font("Cairo", 7.1, FontStyle.Bold),
        .ForeColor = Color.FromArgb(105, 115, 130),
        .TextAlign = ContentAlignment.MiddleCenter
    }

        Dim lblStatus As New Label With {
        .Text = "الحالة",
        .AutoSize = False,
        .Font = New Font("Cairo", 7.1, FontStyle.Bold),
        .ForeColor = Color.FromArgb(105, 115, 130),
        .TextAlign = ContentAlignment.MiddleCenter
    }

        Dim lblSearch As New Label With {
        .Text = "البحث",
        .AutoSize = False,
        .Font = New Font("Cairo", 7.1, FontStyle.Bold),
        .ForeColor = Color.FromArgb(105, 115, 130),
        .TextAlign = ContentAlignment.MiddleCenter
    }

        ' The four caption labels have no Dock or Location set here, so they start at the panel
        ' origin until something else positions them.
        pnlTop.Controls.Add(lblFromDate)
        pnlTop.Controls.Add(lblToDate)
        pnlTop.Controls.Add(lblStatus)
        pnlTop.Controls.Add(lblSearch)


        ' Date pickers are switched back to left-to-right so the dd/MM/yyyy digits are not
        ' mirrored inside the right-to-left form.
        dtpFromDate.Font =
        New Font(
            "Cairo",
            8,
            FontStyle.Regular
        )

        dtpFromDate.Format =
        DateTimePickerFormat.Custom

        dtpFromDate.CustomFormat =
        "dd/MM/yyyy"


        dtpFromDate.RightToLeft =
        RightToLeft.No

        dtpToDate.Font =
        New Font(
            "Cairo",
            8,
            FontStyle.Regular
        )

        dtpToDate.Format =
        DateTimePickerFormat.Custom

        dtpToDate.CustomFormat =
        "dd/MM/yyyy"

        dtpToDate.RightToLeft =
        RightToLeft.No

        cmbStatusFilter.Font =
        New Font(
            "Cairo",
            8,
            FontStyle.Regular
        )

        cmbStatusFilter.DropDownStyle =
        ComboBoxStyle.DropDownList

        cmbStatusFilter.RightToLeft =
        RightToLeft.Yes

        ' Items are cleared before adding so a repeated call does not duplicate the entries; index
        ' 0 is the catch-all entry.
        cmbStatusFilter.Items.Clear()

        cmbStatusFilter.Items.Add(
        "الكل"
    )

        cmbStatusFilter.Items.Add(
        "تم الإرسال"
    )

        cmbStatusFilter.Items.Add(
        "فشل الإرسال"
    )

        ' Selecting the catch-all entry means no status filter is applied until the user picks
        ' one.
        cmbStatusFilter.SelectedIndex = 0
        txtSearchPhone.Font =
        New Font(
            "Cairo",
            7.7,
            FontStyle.Regular
        )

        txtSearchPhone.TextAlign =
        HorizontalAlignment.Center

        txtSearchPhone.RightToLeft =
        RightToLeft.Yes

        txtSearchPhone.BackColor =
        Color.White

        ' The grey foreground marks the box as showing placeholder text rather than user input.
        txtSearchPhone.ForeColor =
        Color.FromArgb(
            145,
            150,
            160
        )


        ' This exact string is what NormalizeSearchPhone treats as empty, so the two must stay
        ' identical or the placeholder would be searched for as real text.
        txtSearchPhone.Text =
        "بحث ذكي: عنوان، نص الرسالة، جوال..."


        AddHandler txtSearchPhone.Enter,
        AddressOf LogSearchEnter


        AddHandler txtSearchPhone.Leave,
        AddressOf LogSearchLeave
        pnlTop.Controls.Add(dtpFromDate)
        pnlTop.Controls.Add(dtpToDate)
        pnlTop.Controls.Add(cmbStatusFilter)
        pnlTop.Controls.Add(txtSearchPhone)

        ' ===============================
' إحصائيات مدمجة داخل شريط الفلاتر
' ===============================

        Dim pnlStatSMS As Panel =
    CreateCompactStatTile(
        "SMS",
        lblTotalSms
    )

        Dim pnlStatWhatsApp As Panel =
    CreateCompactStatTile(
        "WhatsApp",
        lblTotalWhatsApp
    )

        Dim pnlStatApp As Panel =
    CreateCompactStatTile(
        "إشعار",
        lblTotalApp
    )

        Dim pnlStatTotal As Panel =
    CreateCompactStatTile(
        "إجمالي الرسائل",
        lblTotalMessages
    )

        ' Each tile call passes a label field ByRef and replaces it with a new label, so
        ' lblTotalSms and the other totals fields point at the labels inside these tiles after
        ' this point.
        pnlTop.Controls.Add(pnlStatSMS)
        pnlTop.Controls.Add(pnlStatWhatsApp)
        pnlTop.Controls.Add(pnlStatApp)
        pnlTop.Controls.Add(pnlStatTotal)

        Dim placeStats =
    Sub()

        End Sub


        AddHandler pnlTop.Resize,
    Sub()
        placeStats()
    End Sub

        placeStats()
        ' Zero padding lets the grid, docked Fill inside it, reach the container's edges.
        Dim pnlGridContainer As New Panel With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White,
        .Padding = New Padding(0)
    }
        dgvLogs.Dock = DockStyle.Fill
        dgvLogs.RightToLeft = RightToLeft.Yes
        dgvLogs.BorderStyle = BorderStyle.FixedSingle
        dgvLogs.BackgroundColor = Color.White
        pnlGridContainer.Controls.Add(dgvLogs)


        ' The Fill container is added before the Top bar because docking handles later-added
        ' controls first; in this order the bar claims its 126-pixel strip and the grid takes only
        ' what remains below it.
        root.Controls.Add(pnlGridContainer)
        root.Controls.Add(pnlTop)
        Controls.Add(root)
    End Sub
    ''' <summary>
    ''' Builds one small statistics tile with a coloured accent, a title on the right and a large
    ''' value label, and hands that value label back through valueLabel so the caller can update the
    ''' count later.
    ''' </summary>
    Private Function CreateCompactStatTile(
    titleText As String,
    ByRef valueLabel As Label
) As Panel

        Dim pnl As New Panel With {
        .BackColor = Color.White,
        .Padding = New Padding(6, 4, 6, 4)
    }

        ' Blue is the default accent, kept for any title not matched below, such as the
        ' total-messages tile.
        Dim accentColor As Color =
        Color.FromArgb(78, 123, 184)

        If titleText = "إشعار" Then
            accentColor =
            Color.FromArgb(35, 155, 105)

        ElseIf titleText = "WhatsApp" Then
            accentColor =
            Color.FromArgb(95, 85, 180)

        ElseIf titleText = "SMS" Then
            accentColor =
            Color.FromArgb(225, 140, 45)
        End If


        ' Paints a faint top line plus a solid 4-pixel accent strip on the left edge each time the
        ' tile repaints.
        AddHandler pnl.Paint,
            Sub(sender, e)

                Dim g =
                    e.Graphics

                g.SmoothingMode =
                    Drawing2D.SmoothingMode.AntiAlias


                Dim rect =
                    New Rectangle(
                        0,
                        0,
                        pnl.Width - 1,
                        pnl.Height - 1
                    )


                Using pen As New Pen(
                    Color.FromArgb(150, 198, 218, 245),
                    1
                )

                    ' The top line stops 22 pixels short of the right edge, leaving the corner
                    ' above the title unlined.
                    g.DrawLine(
                        pen,
                        rect.X,
                        rect.Y,
                        rect.Right - 22,
                        rect.Y
                    )

                End Using


                Dim accentRect =
                    New Rectangle(
                        0,
                        0,
                        4,
                        pnl.Height - 1
                    )


                Using accentBrush As New SolidBrush(
                    accentColor
                )

                    g.FillRectangle(
                        accentBrush,
                        accentRect
                    )

                End Using


                ' A 2-pixel line at x = 2 is drawn over the accent strip, inset 4 pixels top and
                ' bottom.
                Using accentPen As New Pen(
                    accentColor,
                    2
                )

                    g.DrawLine(
                        accentPen,
                        2,
                        4,
                        2,
                        pnl.Height - 5
                    )

                End Using

            End Sub


        Dim lblTitle As New Label With {
        .Text = titleText,
        .AutoSize = False,
        .Dock = DockStyle.Right,
        .Width = 78,
        .Font = New Font(
            "Cairo",
            6.8,
            FontStyle.Bold
        ),
        .ForeColor = Color.FromArgb(
            90,
            100,
            115
        ),
        .TextAlign =
        ContentAlignment.MiddleRight,
        .RightToLeft =
        RightToLeft.Yes,
        .BackColor =
        Color.Transparent,
        .Padding =
        New Padding(0, 0, 3, 0)
    }


        ' Assigning to the ByRef parameter writes the new label straight into the caller's field;
        ' value text starts at "0" until counts are filled in.
        valueLabel =
        New Label With {
        .Text = "0",
        .AutoSize = False,
        .Dock = DockStyle.Fill,
        .Font = New Font(
            "Cairo",
            10,
            FontStyle.Bold
        ),
        .ForeColor =
        accentColor,
        .TextAlign =
        ContentAlignment.MiddleCenter,
        .RightToLeft =
        RightToLeft.No,
        .BackColor =
        Color.Transparent,
        .Padding =
        New Padding(2, 0, 2, 0)
    }


        ' The Fill value label is added before the Right-docked title for the same docking-order
        ' reason as the main layout, so the title keeps its 78 pixels and the value fills the
        ' rest.
        pnl.Controls.Add(valueLabel)
        pnl.Controls.Add(lblTitle)

        Return pnl

    End Function
    ''' <summary>
    ''' Cleans search input: empty, null or placeholder text gives an empty string. Input that is
    ''' only digits after removing + space - ( ) is returned as those digits, with the leading 0
    ''' dropped when it starts with 05; anything else is returned trimmed but otherwise untouched.
    ''' </summary>
    Private Function NormalizeSearchPhone(phone As String) As String

        If phone Is Nothing Then
            Return ""
        End If

        Dim p = phone.Trim()


        ' The placeholder is compared after trimming, so it must match the text set in
        ' BuildMessageLogsLayout exactly.
        If p = "بحث ذكي: عنوان، نص الرسالة، جوال..." Then
            Return ""
        End If

        If p = "" Then
            Return ""
        End If

        Dim result = p

        result = result.Replace("+", "")
        result = result.Replace(" ", "")
        result = result.Replace("-", "")
        result = result.Replace("(", "")
        result = result.Replace(")", "")

        ' One non-digit character, such as a letter in a title search, makes the input count as
        ' free text.
        Dim looksLikePhoneOnly = True

        For Each c As Char In result
            If Not Char.IsDigit(c) Then
                looksLikePhoneOnly = False
                Exit For
            End If
        Next

        If looksLikePhoneOnly Then

            ' Example: "050-123 4567" becomes "0501234567", then "501234567"; only a leading 05 is
            ' shortened, so "966501234567" stays as it is.
            If result.StartsWith("05") Then
                result = result.Substring(1)
            End If

            Return result
        End If

        ' Free text returns the trimmed original, so separators removed above are kept for text
        ' searches.
        Return p
    End Function

    ''' <summary>
    ''' Gives a button a flat, borderless look with white bold text on the given background colour.
    ''' </summary>
    Private Sub StyleLogButton(
    btn As Button,
    backColorValue As Color
)

        btn.FlatStyle =
        FlatStyle.Flat

        btn.FlatAppearance.BorderSize =
        0

        btn.BackColor =
        backColorValue

        btn.ForeColor =
        Color.White

        btn.Font =
        New Font(
            "Cairo",
            9,
            FontStyle.Bold
        )

        btn.Cursor =
        Cursors.Hand
    End Sub

    ''' <summary>
    ''' Creates a channel filter box with the given text and initial state; BuildMessageLogsLayout
    ''' later overrides its size and font.
    ''' </summary>
    Private Function CreateChannelFilterCheckBox(
    textValue As String,
    checkedValue As Boolean
) As CheckBox

        Return New CheckBox With {
        .Text = textValue,
        .Checked = checkedValue,
        .AutoSize = False,
        .Width = 135,
        .Height = 28,
        .Font = New Font(
            "Cairo",
            9,
            FontStyle.Bold
        ),
        .ForeColor = Color.FromArgb(
            35,
            45,
            65
        ),
        .TextAlign =
        ContentAlignment.MiddleRight,
        .RightToLeft =
        RightToLeft.Yes,
        .Margin =
        New Padding(
            8,
            5,
            8,
            5
        )
    }
    End Function

    ''' <summary>
    ''' Builds a bordered, centred label with a light grey background and a fixed height of 28.
    ''' </summary>
    Private Function CreateSummaryBadge(
    textValue As String
) As Label

        Return New Label With {
        .Text = textValue,
        .AutoSize = False,
        .Height = 28,
        .Font = New Font(
            "Cairo",
            8,
            FontStyle.Bold
        ),
        .ForeColor = Color.FromArgb(
            35,
            45,
            65
        ),
        .BackColor = Color.FromArgb(
            245,
            247,
            250
        ),
        .TextAlign =
        ContentAlignment.MiddleCenter,
        .RightToLeft =
        RightToLeft.Yes,
        .BorderStyle =
        BorderStyle.FixedSingle
    }
    End Function
    ''' <summary>
    ''' Stop followed by Start restarts the timer's full interval, so several quick channel toggles
    ''' lead to a single elapsed tick after the last one.
    ''' </summary>
    Private Sub ChannelFilterChanged(
    sender As Object,
    e As EventArgs
)
        tmrLiveSearch.Stop()
        tmrLiveSearch.Start()
    End Sub

    ''' <summary>
    ''' Returns the stored channel names for the ticked boxes, not their display labels. Each box is
    ''' null-checked because they are created in BuildMessageLogsLayout; before that, or with every
    ''' box unticked, the list is empty.
    ''' </summary>
    Private Function GetSelectedChannels() _
    As List(Of String)

        Dim channels =
        New List(Of String)

        If chkFilterWhatsApp IsNot Nothing AndAlso
           chkFilterWhatsApp.Checked Then

            channels.Add(
                "WhatsApp"
            )
        End If

        If chkFilterSMS IsNot Nothing AndAlso
           chkFilterSMS.Checked Then

            channels.Add(
                "SMS"
            )
        End If

        If chkFilterAppNotification IsNot Nothing AndAlso
           chkFilterAppNotification.Checked Then

            channels.Add(
                "AppNotification"
            )
        End If

        Return channels
    End Function
    ''' <summary>
    ''' Checks the database catalogue for a column by table and column name through parameters. The
    ''' connection must already be open for ExecuteScalar; the match ignores schema, so a same-named
    ''' table in any schema counts.
    ''' </summary>
    Private Function SqlColumnExists(
    con As SqlClient.SqlConnection,
    tableName As String,
    columnName As String
) As Boolean

        Using cmd As New SqlClient.SqlCommand(
        "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @TableName AND COLUMN_NAME = @ColumnName",
        con
    )

            cmd.Parameters.AddWithValue(
            "@TableName",
            tableName
        )

            cmd.Parameters.AddWithValue(
            "@ColumnName",
            columnName
        )

            ' COUNT(*) is 0 when no such column is found and at least 1 when found, so any
            ' positive count means it exists.
            Return Convert.ToInt32(
            cmd.ExecuteScalar()
        ) > 0

        End Using

    End Function
    ''' <summary>
    ''' Styles dgvLogs and arranges the columns generated from its data source. Each column is
    ''' configured only if its name exists, so a data source lacking a column simply skips that
    ''' block.
    ''' </summary>
    Private Sub FormatLogsGridColumns()

        ' Nothing to format when the grid has not been created.
        If dgvLogs Is Nothing Then
            Exit Sub
        End If

        ' =====================================================
        ' أعمدة احترافية ومريحة للعين للسجل الجديد
        ' إلغاء الاعتماد على DisplayOrder
        ' ترتيب الأعمدة يعتمد فقط على DisplayIndex
        ' =====================================================

        dgvLogs.AutoGenerateColumns =
        True

        ' كل مرة تغير النوافذ تتوسع بشكل مناسب
        dgvLogs.AutoSizeColumnsMode =
        DataGridViewAutoSizeColumnsMode.Fill

        ' منع تغيير عرض الأعمدة من المستخدم
        dgvLogs.AllowUserToResizeColumns =
        False

        dgvLogs.AllowUserToResizeRows =
        False

        dgvLogs.AllowUserToOrderColumns =
        False

        ' بدون عمود الترقيم اليساري
        dgvLogs.RowHeadersVisible =
        False

        ' تحديد سطر كامل
        dgvLogs.SelectionMode =
        DataGridViewSelectionMode.FullRowSelect

        dgvLogs.Cursor =
        Cursors.Hand

        dgvLogs.MultiSelect =
        False

        ' للقراءة فقط
        dgvLogs.ReadOnly =
        True

        dgvLogs.BackgroundColor =
        Color.White

        dgvLogs.BorderStyle =
        BorderStyle.None

        dgvLogs.RightToLeft =
        RightToLeft.Yes

        ' Only a vertical bar is offered because Fill sizing keeps all columns inside the grid
        ' width.
        dgvLogs.ScrollBars =
        ScrollBars.Vertical

        dgvLogs.EnableHeadersVisualStyles =
        False

        ' رأس الجدول
        dgvLogs.ColumnHeadersDefaultCellStyle.BackColor =
        Color.FromArgb(35, 45, 65)

        dgvLogs.ColumnHeadersDefaultCellStyle.ForeColor =
        Color.White

        dgvLogs.ColumnHeadersDefaultCellStyle.Font =
        New Font("Cairo", 9, FontStyle.Bold)

        dgvLogs.ColumnHeadersDefaultCellStyle.Alignment =
        DataGridViewContentAlignment.MiddleCenter

        ' السجل الجديد يستخدم Cairo
        dgvLogs.Font =
        New Font("Cairo", 9, FontStyle.Regular)

        dgvLogs.DefaultCellStyle.Alignment =
        DataGridViewContentAlignment.MiddleCenter

        dgvLogs.DefaultCellStyle.ForeColor =
        Color.FromArgb(35, 45, 65)

        ' لون تحديد هادئ
        dgvLogs.DefaultCellStyle.SelectionBackColor =
        Color.FromArgb(210, 225, 245)

        dgvLogs.DefaultCellStyle.SelectionForeColor =
        Color.FromArgb(35, 45, 65)

        ' تقليل حدة البياض
        dgvLogs.RowsDefaultCellStyle.BackColor =
        Color.FromArgb(238, 244, 252)

        dgvLogs.AlternatingRowsDefaultCellStyle.BackColor =
        Color.FromArgb(248, 251, 255)

        ' A fixed 23-pixel row with wrapping off keeps every row single-line, so long message text
        ' is cut off rather than growing the row.
        dgvLogs.RowTemplate.Height =
        23

        dgvLogs.ColumnHeadersHeight =
        40

        dgvLogs.DefaultCellStyle.WrapMode =
        DataGridViewTriState.False

        dgvLogs.ColumnHeadersDefaultCellStyle.WrapMode =
        DataGridViewTriState.False

        dgvLogs.GridColor =
        Color.FromArgb(210, 225, 240)

        ' Only horizontal lines separate rows; no vertical column lines are drawn.
        dgvLogs.CellBorderStyle =
DataGridViewCellBorderStyle.SingleHorizontal

        dgvLogs.ColumnHeadersBorderStyle =
        DataGridViewHeaderBorderStyle.None

        ' =====================================================
        ' إخفاء الأعمدة التقنية
        ' =====================================================
        HideGridColumn("LogID")
        HideGridColumn("StudentID")
        HideGridColumn("MessageID")
        HideGridColumn("MetaResponse")
        HideGridColumn("LanguageCode")
        HideGridColumn("DeliveredAt")
        HideGridColumn("ReadAt")
        HideGridColumn("FailedReason")
        HideGridColumn("ServerNotificationId")
        HideGridColumn("MessageBody")
        HideGridColumn("AppReadStatus")
        HideGridColumn("AppReadAt")
        ' =====================================================
        ' إخفاء الأعمدة التقنية
        ' =====================================================
        HideGridColumn("LogID")
        HideGridColumn("MessageID")
        HideGridColumn("MetaResponse")
        HideGridColumn("LanguageCode")
        HideGridColumn("DeliveredAt")
        HideGridColumn("ReadAt")
        HideGridColumn("FailedReason")
        HideGridColumn("ServerNotificationId")


        ' =====================================================
        ' الجوال أول عمود
        ' =====================================================
        If dgvLogs.Columns.Contains("PhoneNumber") Then

            ' DisplayIndex values 0 to 5 below set the on-screen order independently of the column
            ' order in the data source.
            With dgvLogs.Columns("PhoneNumber")

                .HeaderText =
                "الجوال"

                .DisplayIndex =
                0

                .AutoSizeMode =
                DataGridViewAutoSizeColumnMode.Fill

                ' Fill weights are relative shares: among these six columns only
                ' (12+24+24+12+12+20 = 104), a 1040-pixel area gives the phone 120 and the student
                ' name 240, each raised to its MinimumWidth if smaller; other visible columns also
                ' take a share.
                .FillWeight =
                12

                .MinimumWidth =
                90

            End With

        End If

        ' =====================================================
        ' اسم الطالب
        ' =====================================================
        If dgvLogs.Columns.Contains("StudentName") Then

            With dgvLogs.Columns("StudentName")

                .Visible = True

                .HeaderText =
                "اسم الطالب"

                .DisplayIndex =
                1

                .AutoSizeMode =
                DataGridViewAutoSizeColumnMode.Fill

                .FillWeight =
                24

                .MinimumWidth =
                140

                ' نفس خط الجدول
                .DefaultCellStyle.Font =
                New Font("Cairo", 9, FontStyle.Regular)

                .DefaultCellStyle.Alignment =
                DataGridViewContentAlignment.MiddleCenter

            End With

        End If

        ' =====================================================
        ' العنوان
        ' =====================================================
        If dgvLogs.Columns.Contains("TemplateName") Then

            With dgvLogs.Columns("TemplateName")

                .HeaderText =
                "العنوان"

                .DisplayIndex =
                2

                .AutoSizeMode =
                DataGridViewAutoSizeColumnMode.Fill

                .FillWeight =
                24

                .MinimumWidth =
                130

            End With

        End If

        ' =====================================================
        ' نص الرسالة بعرض مناسب للنافذة الجديدة
        ' =====================================================
        If dgvLogs.Columns.Contains("MessageBody") Then

            With dgvLogs.Columns("MessageBody")

                .HeaderText =
                "نص الرسالة"

                .Width =
                325

                .DefaultCellStyle.Alignment =
                DataGridViewContentAlignment.MiddleCenter

            End With

        End If

        ' =====================================================
        ' النوع
        ' =====================================================
        If dgvLogs.Columns.Contains("SendChannel") Then

            With dgvLogs.Columns("SendChannel")

                .HeaderText =
                "النوع"

                .DisplayIndex =
                3

                .AutoSizeMode =
                DataGridViewAutoSizeColumnMode.Fill

                .FillWeight =
                12

                .MinimumWidth =
                85

            End With

        End If

        ' =====================================================
        ' الحالة
        ' =====================================================
        If dgvLogs.Columns.Contains("MessageStatus") Then

            With dgvLogs.Columns("MessageStatus")

                .HeaderText =
                "الحالة"

                .DisplayIndex =
                4

                .AutoSizeMode =
                DataGridViewAutoSizeColumnMode.Fill

                .FillWeight =
                12

                .MinimumWidth =
                90

            End With

        End If

        ' =====================================================
        ' وقت الإرسال
        ' =====================================================
        If dgvLogs.Columns.Contains("SentAt") Then

            With dgvLogs.Columns("SentAt")

                .HeaderText =
                "وقت الإرسال"

                .DisplayIndex =
                5

                .AutoSizeMode =
                DataGridViewAutoSizeColumnMode.Fill

                .FillWeight =
                20

                .MinimumWidth =
                135

                ' A 12-hour pattern with the culture's AM/PM designator; it applies only when the
                ' cell holds a date value.
                .DefaultCellStyle.Format =
                "yyyy/MM/dd hh:mm tt"

            End With

        End If

    End Sub

    ''' <summary>
    ''' Hides a grid column by name and does nothing when the grid or column is absent.
    ''' </summary>
    Private Sub HideGridColumn(
    columnName As String
)

        If dgvLogs IsNot Nothing AndAlso
       dgvLogs.Columns.Contains(
           columnName
       ) Then

            dgvLogs.Columns(columnName).Visible =
            False

        End If

    End Sub

    ''' <summary>
    ''' Converts stored phone numbers to a local form for display: separators are stripped, then an
    ''' international 9665 prefix or a bare 9-digit 5 number gets a leading 0; anything else is
    ''' returned stripped.
    ''' </summary>
    Private Function FormatPhoneForDisplay(phone As String) As String

        If phone Is Nothing Then
            Return ""
        End If

        Dim p = phone.Trim()

        p = p.Replace("+", "")
        p = p.Replace(" ", "")
        p = p.Replace("-", "")
        p = p.Replace("(", "")
        p = p.Replace(")", "")

        ' Example: "+966 512345678" becomes "966512345678" (12 characters); dropping the first
        ' three gives "512345678", shown as "0512345678".
        If p.StartsWith("9665") AndAlso p.Length >= 12 Then
            Return "0" & p.Substring(3)
        End If

        ' Example: "512345678" has 9 digits and starts with 5, so it is shown as "0512345678".
        If p.StartsWith("5") AndAlso p.Length = 9 Then
            Return "0" & p
        End If

        Return p

    End Function

    ''' <summary>
    ''' Builds the export file name from a fixed Arabic prefix, the current Hijri date and the time;
    ''' fileExtension is appended as given, so it must include its dot, such as ".pdf".
    ''' </summary>
    Private Function GetExportFileName(
    fileExtension As String
) As String

        Dim hijriCulture As New System.Globalization.CultureInfo("ar-SA")

        ' Replacing the calendar on an ar-SA culture makes the yyyy-MM-dd pattern format the date
        ' in the Umm al-Qura calendar instead of the Gregorian one.
        hijriCulture.DateTimeFormat.Calendar =
        New System.Globalization.UmAlQuraCalendar()

        Dim hijriDate As String =
        DateTime.Now.ToString(
            "yyyy-MM-dd",
            hijriCulture
        )

        ' Hyphens stand in for the time separator because a colon is not allowed in Windows file
        ' names; HH gives 24-hour time.
        Dim timeNow As String =
        DateTime.Now.ToString(
            "HH-mm"
        )

        ' اختصار حتى لا يصبح اسم الملف طويلًا جدًا
        Return "سجل الرسائل - " &
               hijriDate & " - الساعة " &
               timeNow &
               fileExtension

    End Function


End Class
