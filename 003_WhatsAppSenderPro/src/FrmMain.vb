' Declares the form-level state that the other parts of the partial FrmMain class share. It covers
' controls built at run time for many screens, cached subscription and update details, timers, and
' connection and enrollment state for fingerprint devices. Those devices are driven through the
' zkemkeeper CZKEM object, and the reader library is held as a Reflection.Assembly and Type. Only
' fields and constants are declared, so each value starts at its language default: Booleans False,
' numbers zero, strings and object references Nothing. The collections created with New exist as
' soon as the form does, so they are empty but never Nothing when other members first read them.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ClosedXML.Excel
Imports System.Security.Cryptography
Imports WhatsAppSenderPro.FrmMain
Imports zkemkeeper

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Private Const NoorPortalUrl As String = "https://noor.moe.gov.sa/Noor/Login.aspx?ref=noor"
    Private dtpNoorUploadDate As DateTimePicker
    Private dgvNoorUpload As DataGridView
    Private lblNoorReadyCount As Label
    Private lblNoorSavedCount As Label
    Private lblNoorStatus As Label
    Private btnNoorPrepare As Button
    Private btnNoorOpenChrome As Button
    Private btnNoorRefresh As Button
    Private noorResultTimer As Timer
    Private cboNoorGrade As ComboBox
    Private cboNoorClass As ComboBox
    Private chkNoorReviewed As CheckBox
    Private lblNoorAbsence As Label
    Private lblNoorLate As Label
    ''' <summary>
    ''' An instance field, so it starts False for every new FrmMain and keeps nothing from earlier
    ''' runs of the program.
    ''' </summary>
    Private zenletra7ReleaseNotesShownThisRun As Boolean
    Private zenletra7ReleaseNotesAfterLoadingTimer As Timer
    Private backButtonToolTip As ToolTip
    ''' <summary>
    ''' Keyed by the Button instance, so each button has at most one stored Rectangle. Add throws
    ''' for a button already present, while the indexer replaces its value.
    ''' </summary>
    Private backButtonNormalBounds As New Dictionary(Of Button, Rectangle)
    Private dtpMessageStatsFrom As DateTimePicker
    Private dtpMessageStatsTo As DateTimePicker
    Private picSidebarLogo As PictureBox
    Private picHeaderZenletra7Logo As PictureBox
    Private sidebarAccordionHost As FlowLayoutPanel
    Private btnSidebarTechnicalSupport As Button
    Private pnlSidebarSubscription As Panel
    Private lblSidebarSubscriptionHeader As Label
    Private lblSidebarSubscriptionPlan As Label
    Private lblSidebarSubscriptionStatus As Label
    Private lblSidebarSubscriptionLimits As Label
    ''' <summary>
    ''' Starts False. Until it is set, the dashboardSubscription strings below are Nothing and both
    ''' colours are Color.Empty, the default value of the Color structure.
    ''' </summary>
    Private dashboardSubscriptionAvailable As Boolean
    Private dashboardSubscriptionPlan As String
    Private dashboardSubscriptionStatus As String
    Private dashboardSubscriptionLimits As String
    Private dashboardSubscriptionStatusColor As Color
    Private dashboardSubscriptionLimitsColor As Color
    ''' <summary>
    ''' Starts False. Until it is set, the cache fields below hold their defaults: Nothing plan and
    ''' status code, no end date, and zero for both limits.
    ''' </summary>
    Private platformSubscriptionCacheLoaded As Boolean
    Private platformSubscriptionCachePlan As String
    Private platformSubscriptionCacheStatusCode As String
    ''' <summary>
    ''' Nullable, so a missing end date is a value with HasValue False rather than a sentinel date.
    ''' Comparing it with a DateTime while it is empty yields Nothing, which an If treats as False.
    ''' </summary>
    Private platformSubscriptionCacheEndDate? As DateTime
    ''' <summary>
    ''' Zero by default. A real limit of zero looks the same, so only the loaded flag above tells
    ''' the two apart.
    ''' </summary>
    Private platformSubscriptionCacheMaxStudents As Integer
    Private platformSubscriptionCacheMaxUsers As Integer
    Private sidebarUpdateAvailable As Boolean
    Private sidebarUpdateVersion As String
    Private sidebarUpdateDetailsText As String
    Private sidebarUpdateMandatory As Boolean
    Private sidebarUpdateDownloadUrl As String
    Private sidebarUpdateFileExists As Boolean
    Private sidebarUpdateSha256 As String
    Private Const DesktopUpdateApiUrl As String = "https://api.updates.example/api/desktop-update/latest"
    ''' <summary>
    ''' Starts False, so the form is not in the read-only state until something sets this.
    ''' </summary>
    Private platformSubscriptionReadOnly As Boolean
    Private platformPresenceTimer As Timer
    ''' <summary>
    ''' Starts False. As a plain Boolean on the UI thread it only marks an operation in progress; it
    ''' is not a lock.
    ''' </summary>
    Private platformPresenceBusy As Boolean
    Private platformReadOnlyTimer As Timer
    ''' <summary>
    ''' Keyed by the control instance, so each control has at most one entry. Dictionary.Add throws
    ''' on a key that is already present, while the indexer overwrites it.
    ''' </summary>
    Private platformReadOnlyOriginalEnabled As New Dictionary(Of Control, Boolean)
    ''' <summary>
    ''' Follows the same keying rule as the control map above, with one stored Boolean per
    ''' DataGridView instance.
    ''' </summary>
    Private platformReadOnlyOriginalGridState As New Dictionary(Of DataGridView, Boolean)
    ''' <summary>
    ''' ToolStripItem does not derive from Control, so menu and toolbar items need their own map
    ''' rather than sharing the control dictionary.
    ''' </summary>
    Private platformReadOnlyOriginalToolStripEnabled As New Dictionary(Of ToolStripItem, Boolean)
    Private btnSidebarPlatformSettings As Button
    Private btnSidebarSecondaryDevices As Button
    Private btnSidebarFingerprintSettings As Button
    Private btnSidebarSubscriptions As Button
    Private btnSidebarStudentActions As Button
    Private btnSidebarAnnouncements As Button
    Private btnSidebarSchoolSwitch As Button
    Private btnSidebarDisplayDashboard As Button
    ''' <summary>
    ''' Created with the form, so it is an empty list, not Nothing, before any panels are added. Its
    ''' order is the order in which the panels were added.
    ''' </summary>
    Private sidebarAccordionSections As New List(Of Panel)
    Private cmbMessageStatsGrade As ComboBox
    Private cmbMessageStatsClass As ComboBox
    Private cmbMessageStatsMessageType As ComboBox
    Private cmbMessageStatsSendType As ComboBox
    Private btnMessageStatsRefresh As Button
    Private btnMessageStatsExcel As Button
    Private btnMessageStatsPdf As Button
    Private lblStatTotalMessages As Label
    Private lblStatTodayMessages As Label
    Private lblStatViewedMessages As Label
    Private lblStatNotViewedMessages As Label
    Private lblStatViewedPercent As Label
    Private lblStatWhatsAppMessages As Label
    Private lblStatAppMessages As Label
    Private lblStatSmsMessages As Label
    Private chartMessageStatsDaily As DataVisualization.Charting.Chart
    Private chartMessageStatsSendTypes As DataVisualization.Charting.Chart
    Private chartMessageStatsViewed As DataVisualization.Charting.Chart
    Private txtPhoneNumberID As TextBox
    Private txtBusinessAccountID As TextBox
    Private txtAccessToken As TextBox
    Private txtApiUrl As TextBox
    Private dgvContactsMain As DataGridView
    Private dgvTemplatesMain As DataGridView
    ' متغيرات لتخزين حالة الفلترة
    Private currentGradeFilter As String
    ''' <summary>
    ''' Nothing by default, which is distinct from an empty string when tested with Is Nothing.
    ''' </summary>
    Private currentClassFilter As String
    Private currentOptInFilter As String
    Private dgvTeachersMain As DataGridView
    Private lblHeaderSchoolName As Label
    Private lblHeaderAcademicYear As Label
    Private picSchoolLogo As PictureBox
    Private schoolLogoDeleteRequested As Boolean
    Private dgvStudentsSync As DataGridView
    Private txtStudentsSyncSearch As TextBox
    Private dtpStatsFrom As DateTimePicker
    Private dtpStatsTo As DateTimePicker
    Private btnStatsApply As Button
    Private btnStatsThisWeek As Button
    Private btnStatsThisMonth As Button
    Private systemIdleTimer As Timer
    Private systemStatsRefreshTimer As Timer
    Private systemIdleMessageFilter As PlatformIdleMessageFilter
    Private systemLastActivityAt As DateTime
    Private systemStatisticsOverlay As Panel
    Private systemStatisticsOverlayVisible As Boolean
    Private systemStatisticsShownByIdle As Boolean
    ''' <summary>
    ''' Fixed at compile time. As an Integer it can only express whole minutes, here 3.
    ''' </summary>
    Private Const SystemStatisticsIdleMinutes As Integer = 3
    Private lblSystemStatsClock As Label
    Private lblSystemStatsLastUpdate As Label
    Private lblSystemStatsStudents As Label
    Private lblSystemStatsTeachers As Label
    Private lblSystemStatsPresent As Label
    Private lblSystemStatsAbsent As Label
    Private lblSystemStatsLate As Label
    Private lblSystemStatsMessagesToday As Label
    Private lblSystemStatsViewedToday As Label
    Private lblSystemStatsNotViewedToday As Label
    Private chartSystemStatsAttendanceWeek As DataVisualization.Charting.Chart
    Private chartSystemStatsMessagesWeek As DataVisualization.Charting.Chart
    Private chartSystemStatsAttendanceToday As DataVisualization.Charting.Chart
    Private isScreenLoading As Boolean
    Private startupLoadingCompleted As Boolean
    ''' <summary>
    ''' A fixed three-character prefix; string comparisons against it are case-sensitive under the
    ''' default Binary Option Compare.
    ''' </summary>
    Private Const COMPLEX_CODE_PREFIX As String = "CMP"
    ''' <summary>
    ''' A compile-time limit of 5.
    ''' </summary>
    Private Const COMPLEX_MAX_SCHOOLS As Integer = 5
    ''' <summary>
    ''' ReadOnly, so it can be assigned only in a constructor of this class. It stays Nothing unless
    ''' a constructor sets it.
    ''' </summary>
    Private ReadOnly ComplexSchoolsFile As String
    Private dgvManualAttendance As DataGridView
    Private dtpManualAttendanceDate As DateTimePicker

    Private cmbManualAttendanceGrade As ComboBox

    Private cmbManualAttendanceClass As ComboBox

    Private cmbManualAttendanceStatus As ComboBox

    Private txtManualAttendanceSearch As TextBox

    Private lblManualAttendanceSummary As Label
    Private lblManualAttendanceTotalValue As Label
    Private lblManualAttendancePresentValue As Label
    Private lblManualAttendanceAbsentValue As Label
    Private lblManualAttendanceLateValue As Label
    Private lblManualAttendanceExcusedValue As Label
    Private lblManualAttendanceExcusedAbsenceValue As Label

    Private lblManualAttendanceDayState As Label
    ''' <summary>
    ''' Starts False; a plain flag on the form instance, reset only when code assigns it.
    ''' </summary>
    Private manualAttendancePullInProgress As Boolean
    Private dgvAttendancePullDevices As DataGridView
    Private dtpAttendancePullDate As DateTimePicker
    Private btnAttendancePullConnect As Button
    Private btnAttendancePullStart As Button
    Private prgAttendancePull As ProgressBar
    Private lblAttendancePullStatus As Label
    Private lblAttendancePullCounter As Label
    Private lblAttendancePullDeviceSummary As Label
    Private attendancePullScreenBusy As Boolean
    ''' <summary>
    ''' Keyed by Integer, so it holds at most one CZKEM object per key. The objects stay referenced
    ''' while they are in the map.
    ''' </summary>
    Private attendancePullConnections As New Dictionary(Of Integer, zkemkeeper.CZKEM)
    Private attendancePullPendingLogs As New List(Of AttendanceDeviceLogItem)
    ''' <summary>
    ''' Adding an id that is already present returns False rather than throwing, so recording the
    ''' same success twice leaves one entry.
    ''' </summary>
    Private attendancePullSuccessfulDeviceIds As New HashSet(Of Integer)
    Private dgvFingerprintDevices As DataGridView
    Private txtFingerprintDeviceSearch As TextBox
    Private lstFingerprintDevices As ListBox
    Private txtFpDeviceName As TextBox
    Private txtFpAddress As TextBox
    Private nudFpPort As NumericUpDown
    Private cmbFpType As ComboBox
    Private rbFpIp As RadioButton
    Private rbFpDns As RadioButton
    Private chkFpActive As CheckBox
    Private dtpFpDeviceTime As DateTimePicker

    ''' <summary>
    ''' Zero until assigned.
    ''' </summary>
    Private currentFingerprintDeviceId As Integer
    ''' <summary>
    ''' Nothing until an instance is created, so code that reads it must expect a missing object.
    ''' </summary>
    Private fingerprintSdk As zkemkeeper.CZKEM
    Private fingerprintSdkConnected As Boolean
    Private fingerprintSdkAddress As String
    Private fingerprintSdkPort As Integer
    Private Const FingerprintMachineNumber As Integer = 1
    Private dgvStudentFingerprints As DataGridView
    Private cmbStudentFingerprintDevice As ComboBox
    Private txtStudentFingerprintSearch As TextBox
    Private cmbStudentFingerprintGradeFilter As ComboBox
    Private cmbStudentFingerprintClassFilter As ComboBox
    Private cmbStudentFingerprintStatusFilter As ComboBox
    Private studentFingerprintLoadingFilters As Boolean
    Private btnStudentFingerprintConnect As Button
    Private btnStudentFingerprintSend As Button
    Private btnStudentFingerprintAdd As Button
    Private lblStudentFingerprintConnection As Label
    Private lblStudentFingerprintSelected As Label
    Private selectedStudentFingerprintContactId As Integer
    Private selectedStudentFingerprintNationalId As String
    Private selectedStudentFingerprintName As String
    Private selectedStudentFingerprintCount As Integer
    Private selectedStudentFingerprintIdentitySent As Boolean
    Private studentFingerprintSentNationalId As String
    Private studentFingerprintSentDeviceId As Integer
    Private studentFingerprintConnectedDeviceId As Integer
    Private studentFingerprintConnectedMachineNumber As Integer
    Private studentFingerprintEnrollForm As Form
    Private studentFingerprintEnrollStatus As Label
    ''' <summary>
    ''' Holds one Label per Integer key; reading a key that is not present through the indexer
    ''' throws KeyNotFoundException.
    ''' </summary>
    Private studentFingerprintFingerLabels As New Dictionary(Of Integer, Label)
    ''' <summary>
    ''' A set, so each Integer appears at most once however many times it is added.
    ''' </summary>
    Private studentFingerprintRegisteredFingers As New HashSet(Of Integer)
    Private studentFingerprintSelectedFingerIndex As Integer
    Private studentFingerprintEnrollmentBusy As Boolean
    Private studentFingerprintReplacingExisting As Boolean
    Private studentFingerprintModalContactId As Integer
    Private studentFingerprintModalNationalId As String
    Private studentFingerprintModalDeviceId As Integer
    Private studentFingerprintModalMachineNumber As Integer
    Private studentFingerprintReplacementBackupTemplate As String
    Private studentFingerprintReplacementBackupFingerIndex As Integer
    Private studentFingerprintFingerActionPanel As Panel
    Private studentFingerprintActionFingerIndex As Integer
    Private studentFingerprintTemplateTimer As Timer
    Private studentFingerprintTemplateAttempts As Integer
    ''' <summary>
    ''' A compile-time cap of 6.
    ''' </summary>
    Private Const StudentFingerprintTemplateMaxAttempts As Integer = 6
    Private studentFingerprintPendingEnrollNumber As String
    Private studentFingerprintPendingFingerIndex As Integer
    Private studentFingerprintPendingFlag As Integer
    Private studentFingerprintEventAttached As Boolean
    Private dgvFpSyncDevices As DataGridView
    Private dgvFpSyncStudents As DataGridView
    Private txtFpSyncSearch As TextBox
    Private lblFpSyncSummary As Label
    Private fpSyncConnections As New Dictionary(Of Integer, zkemkeeper.CZKEM)
    ''' <summary>
    ''' A List, so unlike the dictionary above it can hold the same CZKEM object more than once.
    ''' </summary>
    Private fpSyncDisconnectedSdkObjects As New List(Of zkemkeeper.CZKEM)
    ''' <summary>
    ''' Nothing until a table is assigned.
    ''' </summary>
    Private fpSyncStudentsTable As DataTable
    Private fpSyncSearchInternalChange As Boolean
    Private fpSyncOperationBusy As Boolean
    ''' <summary>
    ''' ReadOnly fixes the dictionary reference after construction, but its entries can still be
    ''' added and removed. Tuple is immutable, so changing a cached time or WeatherInfo means
    ''' storing a new Tuple under the key.
    ''' </summary>
    Private ReadOnly zenletraWeatherCache As Dictionary(Of String, Tuple(Of DateTime, WeatherInfo))
    ''' <summary>
    ''' Dim at class level declares a Private field, the same access as the neighbouring
    ''' declarations.
    ''' </summary>
    Dim ActiveMenuButton As Button
    Private dgvAttendanceReport As DataGridView
    Private dtpAttendanceReportFrom As DateTimePicker
    Private dtpAttendanceReportTo As DateTimePicker
    Private cmbAttendanceReportGrade As ComboBox
    Private cmbAttendanceReportClass As ComboBox
    Private cmbAttendanceReportStatus As ComboBox
    Private cmbAttendanceReportView As ComboBox

    Private txtAttendanceReportSearch As TextBox

    Private lblAttendanceReportTotal As Label
    Private lblAttendanceReportPresent As Label
    Private lblAttendanceReportLate As Label
    Private lblAttendanceReportAbsent As Label
    Private lblAttendanceReportExcused As Label
    Private lblAttendanceReportExcusedAbsence As Label
    Private lblAttendanceReportLateMinutes As Label

    Private lblAttendanceReportResultCount As Label
    Private attendanceReportLoadingFilters As Boolean
    Private attendanceReportShowingStudentDetails As Boolean
    ''' <summary>
    ''' An Arabic prompt meaning roughly "search by student name or identity number". As a constant,
    ''' any code that tells it apart from a typed search must compare against this exact text.
    ''' </summary>
    Private Const AttendanceReportSearchPlaceholder As String = "بحث باسم الطالب أو رقم الهوية"
    Private attendanceExcelInternalOutputPath As String
    Private attendanceExcelInternalSilentMode As Boolean

    Private zk9500SdkAssembly As System.Reflection.Assembly
    Private zk9500SdkType As Type
    ''' <summary>
    ''' Defaults to IntPtr.Zero, as does the database handle below.
    ''' </summary>
    Private zk9500DeviceHandle As IntPtr
    Private zk9500DbHandle As IntPtr

    Private zk9500CaptureTimer As Timer

    ''' <summary>
    ''' Nothing until an array is allocated, so reading its Length first throws
    ''' NullReferenceException.
    ''' </summary>
    Private zk9500CaptureBuffer() As Byte
    Private zk9500TemplateBuffer() As Byte

    Private zk9500ImageWidth As Integer
    Private zk9500ImageHeight As Integer

    Private zk9500ReaderForm As Form
    Private picZk9500Fingerprint As PictureBox
    Private lblZk9500Status As Label
    Private lblZk9500TemplateInfo As Label

    Private btnZk9500Start As Button
    Private btnZk9500Stop As Button
    Private btnZk9500CompareElrelio As Button

    Private zk9500LastTemplateBase64 As String

    Private Const ZK9500_MATCH_THRESHOLD As Integer = 180
    Private Const ZK9500_MIN_SCORE_DIFFERENCE As Integer = 30
    Private zk9500StudentCaptureMode As Boolean
    Private zk9500CaptureContactId As Integer
    Private zk9500CaptureNationalId As String
    Private zk9500CaptureStudentName As String
    Private zk9500CaptureDeviceId As Integer
    Private zk9500CaptureFingerIndex As Integer
    Private zk9500CaptureSaved As Boolean

    'Required by the Windows Form Designer

    Private btnManualAttendanceDeferredSend As Button
    Private tblManualAttendanceFooterLayout As TableLayoutPanel
    Private lblManualAttendanceSendState As Label

    Private attendanceWizardActive As Boolean
    Private attendanceWizardStep As Integer
    ''' <summary>
    ''' Defaults to DateTime.MinValue, as does the start time below, until assigned.
    ''' </summary>
    Private attendanceWizardDate As DateTime
    Private attendanceWizardStartedAt As DateTime
    ''' <summary>
    ''' Defaults to TimeSpan.Zero.
    ''' </summary>
    Private attendanceWizardPullElapsed As TimeSpan
    Private attendanceWizardPullTimer As Timer
    Private attendanceWizardStepsBar As TableLayoutPanel

    Private attendanceWizardFirstSendStageCompleted As Boolean
    Private attendanceWizardFirstSendType As String

    Private lblAttendancePullElapsed As Label

    Private attendancePullMainLayout As TableLayoutPanel
    Private attendancePullDevicesStage As Control
    Private attendancePullWorkStage As Control

    Private btnStudentFingerprintUsb As Button
    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Private studentFingerprintUseUsbReader As Boolean

End Class
