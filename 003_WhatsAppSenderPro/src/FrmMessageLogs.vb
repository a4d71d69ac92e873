Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports ClosedXML.Excel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FrmMessageLogs
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The Finally makes sure the base form is disposed even if disposing the component
            ' container throws; when disposing is False, only the base call runs.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        dgvLogs = New DataGridView()
        btnRefresh = New Button()
        btnClose = New Button()
        pnlFilters = New Panel()
        btnClearFilters = New Button()
        btnSearchLogs = New Button()
        dtpFromDate = New DateTimePicker()
        dtpToDate = New DateTimePicker()
        cmbStatusFilter = New ComboBox()
        txtSearchPhone = New TextBox()
        CType(dgvLogs, ComponentModel.ISupportInitialize).BeginInit()
        pnlFilters.SuspendLayout()
        SuspendLayout()
        ' 
        ' dgvLogs
        ' 
        dgvLogs.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgvLogs.Location = New Point(21, 108)
        dgvLogs.Name = "dgvLogs"
        dgvLogs.RowTemplate.Height = 29
        dgvLogs.Size = New Size(1231, 295)
        dgvLogs.TabIndex = 0
        ' 
        ' btnRefresh
        ' 
        btnRefresh.Location = New Point(718, 409)
        btnRefresh.Name = "btnRefresh"
        btnRefresh.Size = New Size(158, 38)
        btnRefresh.TabIndex = 1
        btnRefresh.Text = "تحديث"
        btnRefresh.UseVisualStyleBackColor = True
        ' 
        ' btnClose
        ' 
        btnClose.Location = New Point(554, 409)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(158, 38)
        btnClose.TabIndex = 1
        btnClose.Text = "اغلاق"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' pnlFilters
        ' 
        pnlFilters.Controls.Add(btnClearFilters)
        pnlFilters.Controls.Add(btnSearchLogs)
        pnlFilters.Controls.Add(dtpFromDate)
        pnlFilters.Controls.Add(dtpToDate)
        pnlFilters.Controls.Add(cmbStatusFilter)
        pnlFilters.Controls.Add(txtSearchPhone)
        pnlFilters.Location = New Point(21, 28)
        pnlFilters.Name = "pnlFilters"
        pnlFilters.Size = New Size(1231, 74)
        pnlFilters.TabIndex = 2
        ' 
        ' btnClearFilters
        ' 
        btnClearFilters.Location = New Point(141, 27)
        btnClearFilters.Name = "btnClearFilters"
        btnClearFilters.Size = New Size(90, 25)
        btnClearFilters.TabIndex = 4
        btnClearFilters.Text = "مسح الفلتر"
        btnClearFilters.UseVisualStyleBackColor = True
        ' 
        ' btnSearchLogs
        ' 
        btnSearchLogs.Location = New Point(248, 27)
        btnSearchLogs.Name = "btnSearchLogs"
        btnSearchLogs.Size = New Size(89, 25)
        btnSearchLogs.TabIndex = 3
        btnSearchLogs.Text = "بحث"
        btnSearchLogs.UseVisualStyleBackColor = True
        ' 
        ' dtpFromDate
        ' 
        dtpFromDate.Location = New Point(571, 25)
        dtpFromDate.Name = "dtpFromDate"
        dtpFromDate.Size = New Size(191, 27)
        dtpFromDate.TabIndex = 2
        ' 
        ' dtpToDate
        ' 
        dtpToDate.Location = New Point(374, 25)
        dtpToDate.Name = "dtpToDate"
        dtpToDate.Size = New Size(191, 27)
        dtpToDate.TabIndex = 2
        ' 
        ' cmbStatusFilter
        ' 
        cmbStatusFilter.FormattingEnabled = True
        cmbStatusFilter.Location = New Point(768, 23)
        cmbStatusFilter.Name = "cmbStatusFilter"
        cmbStatusFilter.Size = New Size(211, 27)
        cmbStatusFilter.TabIndex = 1
        cmbStatusFilter.Text = "الحالة"
        ' 
        ' txtSearchPhone
        ' 
        txtSearchPhone.Location = New Point(989, 25)
        txtSearchPhone.Name = "txtSearchPhone"
        txtSearchPhone.Size = New Size(221, 27)
        txtSearchPhone.TabIndex = 0
        ' 
        ' FrmMessageLogs
        ' 
        AutoScaleDimensions = New SizeF(9F, 19F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1292, 482)
        Controls.Add(pnlFilters)
        Controls.Add(btnClose)
        Controls.Add(btnRefresh)
        Controls.Add(dgvLogs)
        Name = "FrmMessageLogs"
        Text = "FrmMessageLogs"
        CType(dgvLogs, ComponentModel.ISupportInitialize).EndInit()
        pnlFilters.ResumeLayout(False)
        pnlFilters.PerformLayout()
        ResumeLayout(False)
    End Sub
    ''' <summary>
    ''' These designer controls are declared WithEvents, so any Handles clause on the form attaches
    ''' to whatever instance the field holds.
    ''' </summary>
    Friend WithEvents dgvLogs As DataGridView
    Friend WithEvents btnRefresh As Button
    Friend WithEvents btnClose As Button
    Friend WithEvents pnlFilters As Panel
    Friend WithEvents btnClearFilters As Button
    Friend WithEvents btnSearchLogs As Button
    Friend WithEvents dtpToDate As DateTimePicker
    Friend WithEvents cmbStatusFilter As ComboBox
    Friend WithEvents txtSearchPhone As TextBox
    Friend WithEvents dtpFromDate As DateTimePicker


    ''' <summary>
    ''' This timer is created when the field initializes, before InitializeComponent runs; Load
    ''' later sets its interval to 500 milliseconds.
    ''' </summary>
    Private WithEvents tmrLiveSearch As New Timer()

    ''' <summary>
    ''' InitializeComponent never creates these checkboxes and labels, so each one stays Nothing
    ''' until other code assigns it.
    ''' </summary>
    Private chkFilterWhatsApp As CheckBox
    Private chkFilterSMS As CheckBox
    Private chkFilterAppNotification As CheckBox
    Private lblTotalMessages As Label
    Private lblTotalApp As Label
    Private lblTotalWhatsApp As Label
    Private lblTotalSms As Label

    ''' <summary>
    ''' The layout is built first, then the dates are set, and ApplyCurrentFilters runs last, so the
    ''' first filtering sees the default one-month range.
    ''' </summary>
    Private Sub FrmMessageLogs_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BuildMessageLogsLayout()

        tmrLiveSearch.Interval = 500
        ' By default the filter covers the last month up to today.
        dtpFromDate.Value = Date.Today.AddMonths(-1)
        dtpToDate.Value = Date.Today
        ApplyCurrentFilters()
    End Sub
    ''' <summary>
    ''' The print row index starts at zero.
    ''' </summary>
    Private printRowIndex As Integer = 0
    Private printVisibleColumns As List(Of DataGridViewColumn)
    ''' <summary>
    ''' This handler has no Handles clause, so it runs only if it is attached elsewhere. It checks
    ''' the row count, asks for a path, shows a wait form, writes the workbook, closes the wait form
    ''' and then offers to open the file.
    ''' </summary>
    Private Sub btnExportExcel_Click(sender As Object, e As EventArgs)

        ' The check runs before the save dialog, so an empty log never asks for a file name.
        If GetMessageReportActualRowCount() = 0 Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Return
        End If

        Using dlg As New SaveFileDialog()
            dlg.Title = "تصدير سجل الرسائل إلى Excel"
            dlg.Filter = "Excel Workbook (*.xlsx)|*.xlsx"
            dlg.DefaultExt = "xlsx"
            dlg.AddExtension = True
            dlg.FileName = GetExportFileName(".xlsx")

            ' Cancelling the dialog returns before any wait form exists, so there is nothing to
            ' clean up.
            If dlg.ShowDialog() <> DialogResult.OK Then
                Return
            End If

            Dim wait As FrmPleaseWait = Nothing

            Try
                wait = FrmPleaseWait.ShowWait(dgvLogs, "جاري تصدير سجل الرسائل إلى Excel...", "فضلاً انتظر")

                ' Lets the wait form paint before the export runs on the UI thread and blocks it.
                Application.DoEvents()

                CreateMessageLogsUnifiedReportExcel(dlg.FileName)

                FrmPleaseWait.CloseWait(wait)
                ' Marks the wait form as already closed, so the Catch block does not close it a
                ' second time if a later step throws.
                wait = Nothing

                ' Focus goes back to the host form before the confirm box appears, once the wait
                ' form has closed.
                RestoreHostFormFocus()

                If AppMsg.Confirm("تم تصدير سجل الرسائل إلى Excel بنجاح." & vbCrLf & vbCrLf &
                               "هل تريد فتح الملف؟") = DialogResult.Yes Then
                    Process.Start(dlg.FileName)
                End If
            Catch ex As Exception
                ' The wait variable still holds the form here only if the failure happened before
                ' CloseWait ran. After that point it is Nothing.
                FrmPleaseWait.CloseWait(wait)
                AppMsg.Error("فشل تصدير Excel:" & vbCrLf & ex.Message)
            End Try
        End Using


    End Sub
    ''' <summary>
    ''' This follows the same flow as the Excel export. It writes a temporary workbook first and
    ''' converts that workbook into the chosen PDF file.
    ''' </summary>
    Private Sub btnExportPdf_Click(sender As Object, e As EventArgs)


        If GetMessageReportActualRowCount() = 0 Then
            AppMsg.Warning("لا توجد بيانات لتصديرها.")
            Return
        End If

        Using dlg As New SaveFileDialog()
            dlg.Title = "تصدير سجل الرسائل إلى PDF"
            dlg.Filter = "PDF File (*.pdf)|*.pdf"
            dlg.DefaultExt = "pdf"
            dlg.AddExtension = True
            dlg.FileName = GetExportFileName(".pdf")

            If dlg.ShowDialog() <> DialogResult.OK Then
                Return
            End If

            Dim wait As FrmPleaseWait = Nothing
            Dim tempExcelPath As String = ""

            Try
                wait = FrmPleaseWait.ShowWait(dgvLogs, "جاري تصدير سجل الرسائل إلى PDF...", "فضلاً انتظر")

                Application.DoEvents()

                ' The "N" format gives 32 hex digits with no hyphens, so every export gets its own
                ' temp file and two exports never overwrite each other.
                tempExcelPath = Path.Combine(
                    Path.GetTempPath(),
                    "DRAVOVO_MessageLogs_" & Guid.NewGuid().ToString("N") & ".xlsx"
                )

                ' The PDF is produced from the same Excel report, so both exports share one
                ' layout.
                CreateMessageLogsUnifiedReportExcel(tempExcelPath)
                ' The conversion reads the temp workbook that was just written. A failure in
                ' either step lands in the same Catch, and the Finally still removes the temp
                ' file.
                ExportMessageLogsExcelToPdf(tempExcelPath, dlg.FileName)

                FrmPleaseWait.CloseWait(wait)
                wait = Nothing

                RestoreHostFormFocus()

                If AppMsg.Confirm("تم تصدير سجل الرسائل إلى PDF بنجاح." & vbCrLf & vbCrLf &
                               "هل تريد فتح الملف؟") = DialogResult.Yes Then
                    Process.Start(dlg.FileName)
                End If
            Catch ex As Exception
                FrmPleaseWait.CloseWait(wait)
                AppMsg.Error("فشل تصدير PDF:" & vbCrLf & ex.Message)
            Finally
                ' Runs whether the export succeeded or failed. An empty path means the temp name
                ' was never built, so there is nothing to delete.
                Try
                    ' The inner Try swallows any delete error, so a temp file that cannot be
                    ' removed never replaces the success or failure message already shown to the
                    ' user.
                    If tempExcelPath <> "" AndAlso File.Exists(tempExcelPath) Then
                        File.Delete(tempExcelPath)
                    End If
                Catch
                End Try
            End Try
        End Using


    End Sub

End Class
