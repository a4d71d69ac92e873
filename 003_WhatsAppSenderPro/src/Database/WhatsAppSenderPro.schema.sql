-- Tables, columns and the stored procedure that the program reads and writes but creates nowhere
-- itself. Run once on the main database (WhatsAppSenderPro) before the first start; each school
-- database (DRAVOVO_SCHOOL_<n>) is made later as a copy of the main one and so holds them too.
-- Running it again changes nothing that exists. No subscription, activation or key is seeded.

IF OBJECT_ID(N'dbo.WhatsAppContacts', N'U') IS NULL
CREATE TABLE dbo.WhatsAppContacts (
    ContactID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NationalID NVARCHAR(50) NULL,
    FullName NVARCHAR(200) NULL,
    GradeName NVARCHAR(100) NULL,
    ClassName NVARCHAR(100) NULL,
    PhoneNumber NVARCHAR(50) NULL,
    GroupName NVARCHAR(100) NULL,
    City NVARCHAR(100) NULL,
    OptInStatus NVARCHAR(50) NULL,
    IsActive BIT NULL DEFAULT(1),
    IsSynced BIT NULL DEFAULT(0),
    HasOptIn BIT NULL,
    HasWhatsAppInteraction BIT NULL,
    ServerStudentId INT NULL,
    LastSyncAt DATETIME NULL,
    CreatedDate DATETIME NULL DEFAULT(GETDATE()),
    -- Brothers share a guardian's phone: the import looks a student up by name and phone.
    CONSTRAINT UQ_WhatsAppContacts_Phone_Name UNIQUE (PhoneNumber, FullName)
);
GO

IF OBJECT_ID(N'dbo.Contacts', N'U') IS NULL
CREATE TABLE dbo.Contacts (
    ContactID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NationalID NVARCHAR(50) NULL,
    FullName NVARCHAR(200) NULL,
    GradeName NVARCHAR(100) NULL,
    ClassName NVARCHAR(100) NULL,
    PhoneNumber NVARCHAR(50) NULL,
    IsActive BIT NULL DEFAULT(1)
);
GO

IF OBJECT_ID(N'dbo.SchoolInfo', N'U') IS NULL
CREATE TABLE dbo.SchoolInfo (
    SchoolID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SchoolName NVARCHAR(200) NULL,
    SchoolCode NVARCHAR(100) NULL,
    MinistryNumber NVARCHAR(100) NULL,
    EducationDept NVARCHAR(200) NULL,
    PrincipalName NVARCHAR(150) NULL,
    ManagerName NVARCHAR(150) NULL,
    SchoolMobile NVARCHAR(50) NULL,
    SchoolPhone NVARCHAR(50) NULL,
    SchoolMapUrl NVARCHAR(500) NULL,
    LogoPath NVARCHAR(500) NULL,
    SchoolLogoData VARBINARY(MAX) NULL
);
GO

IF OBJECT_ID(N'dbo.SystemSettings', N'U') IS NULL
CREATE TABLE dbo.SystemSettings (
    SettingName NVARCHAR(100) NOT NULL PRIMARY KEY,
    SettingValue NVARCHAR(MAX) NULL
);
GO

IF OBJECT_ID(N'dbo.WhatsAppMessageLogs', N'U') IS NULL
CREATE TABLE dbo.WhatsAppMessageLogs (
    LogID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PhoneNumber NVARCHAR(50) NULL,
    TemplateName NVARCHAR(200) NULL,
    LanguageCode NVARCHAR(10) NULL,
    MessageID NVARCHAR(200) NULL,
    MessageStatus NVARCHAR(50) NULL,
    MetaResponse NVARCHAR(MAX) NULL,
    FailedReason NVARCHAR(MAX) NULL,
    StudentID INT NULL,
    StudentName NVARCHAR(200) NULL,
    ServerNotificationId INT NULL,
    AppReadStatus NVARCHAR(50) NULL,
    AppReadAt DATETIME NULL,
    SentAt DATETIME NULL DEFAULT(GETDATE()),
    DeliveredAt DATETIME NULL,
    ReadAt DATETIME NULL,
    SendChannel NVARCHAR(30) NULL,
    MessageBody NVARCHAR(MAX) NULL,
    MessageImportance NVARCHAR(30) NULL
);
GO

IF OBJECT_ID(N'dbo.Teachers', N'U') IS NULL
CREATE TABLE dbo.Teachers (
    TeacherID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NationalID NVARCHAR(50) NULL,
    FullName NVARCHAR(200) NULL,
    PhoneNumber NVARCHAR(50) NULL,
    Specialization NVARCHAR(150) NULL,
    TeachingSubject NVARCHAR(150) NULL,
    IsActive BIT NULL DEFAULT(1),
    CreatedAt DATETIME NULL DEFAULT(GETDATE()),
    UpdatedAt DATETIME NULL
);
GO

IF OBJECT_ID(N'dbo.WhatsAppTemplates', N'U') IS NULL
CREATE TABLE dbo.WhatsAppTemplates (
    TemplateID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TemplateName NVARCHAR(200) NULL,
    DisplayName NVARCHAR(200) NULL,
    MessageBody NVARCHAR(MAX) NULL,
    LanguageCode NVARCHAR(10) NULL,
    IsApproved BIT NULL,
    IsActive BIT NULL DEFAULT(1),
    Category NVARCHAR(50) NULL,
    Status NVARCHAR(30) NULL,
    Notes NVARCHAR(500) NULL
);
GO

IF OBJECT_ID(N'dbo.WhatsAppSettings', N'U') IS NULL
CREATE TABLE dbo.WhatsAppSettings (
    SettingID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PhoneNumberID NVARCHAR(100) NULL,
    BusinessAccountID NVARCHAR(100) NULL,
    AccessToken NVARCHAR(MAX) NULL,
    ApiUrl NVARCHAR(500) NULL,
    IsActive BIT NULL
);
GO

IF OBJECT_ID(N'dbo.SmsProviders', N'U') IS NULL
CREATE TABLE dbo.SmsProviders (
    ProviderID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProviderCode NVARCHAR(50) NOT NULL UNIQUE,
    ProviderName NVARCHAR(150) NULL,
    ApiSendUrl NVARCHAR(500) NULL,
    ApiBalanceUrl NVARCHAR(500) NULL,
    Username NVARCHAR(150) NULL,
    ApiKey NVARCHAR(500) NULL,
    ApiSecret NVARCHAR(500) NULL,
    SenderName NVARCHAR(50) NULL,
    AuthType NVARCHAR(30) NULL,
    IsActive BIT NULL,
    IsDefault BIT NULL,
    CreatedAt DATETIME NULL,
    UpdatedAt DATETIME NULL
);
GO

IF OBJECT_ID(N'dbo.SmsProviderPackages', N'U') IS NULL
CREATE TABLE dbo.SmsProviderPackages (
    PackageID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProviderID INT NOT NULL
);
GO

IF OBJECT_ID(N'dbo.ZENLETRA7ComplexSchoolDirectory', N'U') IS NULL
CREATE TABLE dbo.ZENLETRA7ComplexSchoolDirectory (
    ComplexCode NVARCHAR(100) NOT NULL,
    MinistryNumber NVARCHAR(100) NOT NULL,
    SchoolName NVARCHAR(200) NULL,
    DatabaseName NVARCHAR(128) NOT NULL,
    SortOrder INT NOT NULL DEFAULT(0),
    IsEnabled BIT NOT NULL DEFAULT(1),
    PRIMARY KEY (ComplexCode, MinistryNumber)
);
GO

IF OBJECT_ID(N'dbo.Zenletra7DeviceApprovals', N'U') IS NULL
CREATE TABLE dbo.Zenletra7DeviceApprovals (
    DeviceId UNIQUEIDENTIFIER NOT NULL PRIMARY KEY,
    DeviceName NVARCHAR(150) NULL,
    PublicKeyHash VARBINARY(32) NOT NULL UNIQUE,
    ApprovalStatus NVARCHAR(12) NOT NULL,
    RequestedAt DATETIME2 NOT NULL,
    LastSeenAt DATETIME2 NULL,
    ApprovedAt DATETIME2 NULL,
    RevokedAt DATETIME2 NULL,
    ApprovedBy NVARCHAR(100) NULL
);
GO

IF OBJECT_ID(N'dbo.Zenletra7DeviceSchoolAccess', N'U') IS NULL
CREATE TABLE dbo.Zenletra7DeviceSchoolAccess (
    DeviceId UNIQUEIDENTIFIER NOT NULL,
    ComplexCode NVARCHAR(100) NOT NULL,
    MinistryNumber NVARCHAR(100) NOT NULL,
    AllowedBy NVARCHAR(100) NULL,
    PRIMARY KEY (DeviceId, ComplexCode, MinistryNumber)
);
GO

IF OBJECT_ID(N'dbo.Zenletra7ComplexUserSchoolAccess', N'U') IS NULL
CREATE TABLE dbo.Zenletra7ComplexUserSchoolAccess (
    ComplexCode NVARCHAR(100) NOT NULL,
    UserID INT NOT NULL,
    MinistryNumber NVARCHAR(100) NOT NULL,
    IsAllowed BIT NOT NULL DEFAULT(1),
    GrantedBy NVARCHAR(100) NULL,
    PRIMARY KEY (ComplexCode, UserID, MinistryNumber)
);
GO

IF OBJECT_ID(N'dbo.SchoolAnnouncements', N'U') IS NULL
CREATE TABLE dbo.SchoolAnnouncements (
    AnnouncementID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SchoolID INT NULL,
    Title NVARCHAR(300) NULL,
    Body NVARCHAR(MAX) NULL,
    ImageUrl NVARCHAR(1000) NULL,
    TargetType NVARCHAR(20) NULL,
    GradeName NVARCHAR(100) NULL,
    ClassName NVARCHAR(100) NULL,
    PublishedAt DATETIME NULL,
    ExpiresAt DATETIME NULL,
    IsActive BIT NULL DEFAULT(1),
    CreatedBy NVARCHAR(150) NULL,
    CreatedAt DATETIME NULL
);
GO

IF OBJECT_ID(N'dbo.Zenletra7PrincipalProvisioning', N'U') IS NULL
CREATE TABLE dbo.Zenletra7PrincipalProvisioning (
    ProvisioningID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    StatusCode NVARCHAR(30) NOT NULL,
    CreatedAtUtc DATETIME2 NOT NULL DEFAULT(SYSUTCDATETIME())
);
GO

-- One row per subscription period of a school; the newest SubscriptionId is the current one.
IF OBJECT_ID(N'dbo.SchoolSubscriptions', N'U') IS NULL
CREATE TABLE dbo.SchoolSubscriptions (
    SubscriptionId INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SchoolId INT NOT NULL,
    PlanCode NVARCHAR(50) NULL,
    SubscriptionNameAr NVARCHAR(200) NULL,
    StatusCode NVARCHAR(20) NOT NULL,
    IsTrial BIT NOT NULL DEFAULT(0),
    MaxStudents INT NOT NULL,
    MaxUsers INT NOT NULL,
    EndDate DATE NOT NULL,
    GraceDays INT NOT NULL DEFAULT(0)
);
GO

-- StudentPermits and Zenletra7AttendanceDayModes are created by the program, without the columns
-- below that it also reads and writes. Created here with them when missing, else the columns are added.
IF OBJECT_ID(N'dbo.StudentPermits', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.StudentPermits (
        PermitID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        PermitNumber NVARCHAR(30) NOT NULL UNIQUE,
        ContactID INT NOT NULL,
        PermitType NVARCHAR(20) NOT NULL,
        PermitDate DATE NOT NULL,
        PermitTime DATETIME NOT NULL,
        PeriodNumber INT NOT NULL DEFAULT(0),
        PeriodName NVARCHAR(100) NULL,
        Reason NVARCHAR(250) NULL,
        GuardianName NVARCHAR(150) NULL,
        GuardianRelation NVARCHAR(80) NULL,
        GuardianMobile NVARCHAR(30) NULL,
        IssuedBy NVARCHAR(150) NULL,
        PrintedAt DATETIME NULL,
        Notes NVARCHAR(500) NULL,
        CreatedAt DATETIME NOT NULL DEFAULT(GETDATE()),
        UpdatedAt DATETIME NULL
    );
    CREATE INDEX IX_StudentPermits_Date ON dbo.StudentPermits(PermitDate);
    CREATE INDEX IX_StudentPermits_ContactDate ON dbo.StudentPermits(ContactID, PermitDate);
END;
GO

IF COL_LENGTH(N'dbo.StudentPermits', N'PermitStatus') IS NULL
ALTER TABLE dbo.StudentPermits ADD
    PermitStatus NVARCHAR(20) NULL,
    ExitConfirmed BIT NULL,
    ExitConfirmedAt DATETIME NULL,
    ExitConfirmedBy NVARCHAR(100) NULL,
    ExitGateDevice NVARCHAR(100) NULL,
    ExitGateNotes NVARCHAR(500) NULL;
GO

IF OBJECT_ID(N'dbo.Zenletra7AttendanceDayModes', N'U') IS NULL
CREATE TABLE dbo.Zenletra7AttendanceDayModes (
    AttendanceDate DATE NOT NULL PRIMARY KEY,
    DayMode VARCHAR(24) NOT NULL,
    Notes NVARCHAR(300) NULL,
    ModifiedAt DATETIME2 NOT NULL DEFAULT SYSUTCDATETIME()
);
GO

IF COL_LENGTH(N'dbo.Zenletra7AttendanceDayModes', N'CreatedBy') IS NULL
ALTER TABLE dbo.Zenletra7AttendanceDayModes ADD
    CreatedBy NVARCHAR(120) NULL,
    CreatedAt DATETIME NULL;
GO

-- The program creates the tables below on first use of one screen, but other jobs read them
-- before that screen has ever run. Created here as the program creates them.

-- Read by the idle statistics, the attendance report, the Noor upload and the dashboard; created
-- by the manual attendance and fingerprint-pull screens.
IF OBJECT_ID(N'dbo.StudentAttendance', N'U') IS NULL
CREATE TABLE dbo.StudentAttendance (
    AttendanceID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContactID INT NOT NULL,
    AttendanceDate DATE NOT NULL,
    AttendanceStatus NVARCHAR(20) NOT NULL,
    LateMinutes INT NOT NULL CONSTRAINT DF_StudentAttendance_LateMinutes DEFAULT(0),
    FirstPunchTime DATETIME NULL,
    LastPunchTime DATETIME NULL,
    DeviceID INT NULL,
    Notes NVARCHAR(500) NULL,
    SourceName NVARCHAR(30) NOT NULL CONSTRAINT DF_StudentAttendance_Source DEFAULT(N'Manual'),
    CreatedAt DATETIME NOT NULL CONSTRAINT DF_StudentAttendance_CreatedAt DEFAULT(GETDATE()),
    UpdatedAt DATETIME NULL,
    CONSTRAINT UQ_StudentAttendance_ContactDate UNIQUE(ContactID, AttendanceDate)
);
GO

-- Read by the students-outside list and the return search; created by the exit gate's first scan
-- or the exit-gate report.
IF OBJECT_ID(N'dbo.StudentPermitGateLog', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.StudentPermitGateLog (
        GateLogID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        PermitID INT NULL,
        ContactID INT NULL,
        PermitNumber NVARCHAR(100) NOT NULL DEFAULT(N''),
        StudentName NVARCHAR(250) NOT NULL DEFAULT(N''),
        ScannedAt DATETIME NOT NULL DEFAULT(GETDATE()),
        ConfirmedAt DATETIME NULL,
        OperationResult NVARCHAR(30) NOT NULL,
        IsConfirmed BIT NOT NULL DEFAULT(0),
        RejectReason NVARCHAR(500) NOT NULL DEFAULT(N''),
        GateUser NVARCHAR(150) NOT NULL DEFAULT(N''),
        GateDevice NVARCHAR(150) NOT NULL DEFAULT(N''),
        IPAddress NVARCHAR(60) NOT NULL DEFAULT(N'')
    );
    CREATE INDEX IX_StudentPermitGateLog_ScannedAt ON dbo.StudentPermitGateLog(ScannedAt);
    CREATE INDEX IX_StudentPermitGateLog_PermitNumber ON dbo.StudentPermitGateLog(PermitNumber);
END;
GO

-- Read by the late-students report; created by the permits and period-times screens.
IF OBJECT_ID(N'dbo.SchoolPeriods', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SchoolPeriods (
        PeriodID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        ScheduleType NVARCHAR(20) NOT NULL,
        PeriodNumber INT NOT NULL,
        PeriodName NVARCHAR(100) NOT NULL,
        StartTime TIME(0) NOT NULL,
        EndTime TIME(0) NOT NULL,
        IsActive BIT NOT NULL DEFAULT(1),
        CreatedAt DATETIME NOT NULL DEFAULT(GETDATE()),
        UpdatedAt DATETIME NULL
    );
    CREATE UNIQUE INDEX UX_SchoolPeriods_Schedule_Period ON dbo.SchoolPeriods(ScheduleType, PeriodNumber);
END;
GO

-- Read by the permits screen's fingerprint entry and the USB reader's identification; created by
-- the student fingerprints, device sync and duplicate scan screens.
IF OBJECT_ID(N'dbo.StudentFingerprints', N'U') IS NULL
CREATE TABLE dbo.StudentFingerprints (
    StudentFingerprintID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContactID INT NOT NULL,
    NationalID NVARCHAR(20) NOT NULL,
    DeviceID INT NOT NULL,
    FingerIndex INT NOT NULL,
    TemplateData VARBINARY(MAX) NULL,
    RegisteredAt DATETIME NOT NULL CONSTRAINT DF_StudentFingerprints_RegisteredAt DEFAULT(GETDATE()),
    IsActive BIT NOT NULL CONSTRAINT DF_StudentFingerprints_IsActive DEFAULT(1),
    CONSTRAINT UQ_StudentFingerprints_DeviceStudentFinger UNIQUE(DeviceID, NationalID, FingerIndex)
);
GO

-- Read by the USB reader's identification; created by the fingerprint device screens.
IF OBJECT_ID(N'dbo.FingerprintDevices', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.FingerprintDevices (
        DeviceID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
        DeviceName NVARCHAR(150) NOT NULL,
        DeviceModel NVARCHAR(100) NULL,
        DeviceType NVARCHAR(50) NOT NULL,
        IPAddress NVARCHAR(50) NOT NULL,
        PortNumber INT NOT NULL CONSTRAINT DF_FingerprintDevices_Port DEFAULT(4370),
        MachineNumber INT NOT NULL CONSTRAINT DF_FingerprintDevices_Machine DEFAULT(1),
        CommPassword NVARCHAR(100) NULL,
        IsActive BIT NOT NULL CONSTRAINT DF_FingerprintDevices_Active DEFAULT(1),
        LastConnectionStatus NVARCHAR(30) NULL,
        LastConnectionAt DATETIME NULL,
        LastPullAt DATETIME NULL,
        CreatedAt DATETIME NOT NULL CONSTRAINT DF_FingerprintDevices_Created DEFAULT(GETDATE()),
        UpdatedAt DATETIME NULL
    );
    CREATE UNIQUE INDEX UX_FingerprintDevices_IP_Port ON dbo.FingerprintDevices(IPAddress, PortNumber);
END;
GO

-- Read by the device sync that follows an activation or a recovery; created when the main window
-- starts.
IF OBJECT_ID(N'dbo.SchoolDevices', N'U') IS NULL
BEGIN
    CREATE TABLE dbo.SchoolDevices (
        DeviceID INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_SchoolDevices PRIMARY KEY,
        DeviceKey NVARCHAR(200) NOT NULL,
        DeviceName NVARCHAR(150) NOT NULL,
        DeviceType NVARCHAR(20) NOT NULL,
        RustDeskId NVARCHAR(50) NULL,
        LastSeenAt DATETIME2 NOT NULL CONSTRAINT DF_SchoolDevices_LastSeenAt DEFAULT SYSUTCDATETIME(),
        CreatedAt DATETIME2 NOT NULL CONSTRAINT DF_SchoolDevices_CreatedAt DEFAULT SYSUTCDATETIME()
    );
    CREATE UNIQUE INDEX UX_SchoolDevices_DeviceKey ON dbo.SchoolDevices(DeviceKey);
END;
GO

-- Brings the school's newest subscription up to date with today and returns it: ACTIVE until
-- EndDate, GRACE for GraceDays after it, EXPIRED after that; SUSPENDED stays as it is.
IF OBJECT_ID(N'dbo.sp_UpdateAndGetSchoolSubscription', N'P') IS NOT NULL
DROP PROCEDURE dbo.sp_UpdateAndGetSchoolSubscription;
GO

CREATE PROCEDURE dbo.sp_UpdateAndGetSchoolSubscription
    @SchoolId INT
AS
BEGIN
    UPDATE dbo.SchoolSubscriptions
    SET StatusCode = CASE
        WHEN StatusCode = N'SUSPENDED' THEN N'SUSPENDED'
        WHEN CAST(GETDATE() AS DATE) <= EndDate THEN N'ACTIVE'
        WHEN CAST(GETDATE() AS DATE) <= DATEADD(DAY, GraceDays, EndDate) THEN N'GRACE'
        ELSE N'EXPIRED' END
    WHERE SubscriptionId = (SELECT MAX(SubscriptionId) FROM dbo.SchoolSubscriptions WHERE SchoolId = @SchoolId);

    SELECT TOP 1 PlanCode, SubscriptionNameAr, StatusCode, IsTrial,
        MaxStudents AS EffectiveMaxStudents, MaxUsers AS EffectiveMaxUsers
    FROM dbo.SchoolSubscriptions
    WHERE SchoolId = @SchoolId
    ORDER BY SubscriptionId DESC;
END;
GO
