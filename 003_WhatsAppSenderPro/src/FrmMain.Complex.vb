Imports System.Data.SqlClient

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

#Region "Complex Schools"

    Partial Private Class ComplexSchoolEntry
        ''' <summary>
        ''' Place of the stage in the complex, from GetComplexStageOrder. It is stored as the
        ''' directory's SortOrder, so stages list from kindergarten to secondary.
        ''' </summary>
        Public Property StageOrder As Integer
    End Class

    ''' <summary>
    ''' Same stage names as GetComplexStageCode and the add dialog's combo, numbered in school
    ''' order. Any other text sorts after the five stages.
    ''' </summary>
    Private Function GetComplexStageOrder(stageName As String) As Integer
        Select Case stageName.Trim()
            Case "رياض أطفال" : Return 1
            Case "الطفولة المبكرة" : Return 2
            Case "الابتدائي" : Return 3
            Case "المتوسط" : Return 4
            Case "الثانوي" : Return 5
            Case Else : Return 99
        End Select
    End Function

    ''' <summary>
    ''' Registers a new stage of the complex. Its database is made first (a copy of the main
    ''' database by backup and restore, or an existing database with the same ministry number),
    ''' then the stage is listed in the central directory that secondary computers and user rights
    ''' read, and last in this computer's complex file, which LoadComplexSchools reads back.
    ''' </summary>
    Private Sub InsertComplexSchool(school As ComplexSchoolEntry)
        EnsureComplexSchoolDatabase(school.DatabaseName, school.SchoolName, school.MinistryNumber)

        Dim complexCode As String = GetSystemSetting("PlatformActivationSchoolCode", "").Trim()
        Using con As New SqlConnection(ModuleConnection.ComplexDirectoryConnectionString)
            con.Open()
            Using cmd As New SqlCommand("IF NOT EXISTS (SELECT 1 FROM dbo.ZENLETRA7ComplexSchoolDirectory WHERE ComplexCode=@complex AND MinistryNumber=@ministry) INSERT INTO dbo.ZENLETRA7ComplexSchoolDirectory (ComplexCode, MinistryNumber, SchoolName, DatabaseName, SortOrder, IsEnabled) VALUES (@complex, @ministry, @name, @db, @order, 1);", con)
                cmd.Parameters.Add("@complex", SqlDbType.NVarChar, 100).Value = complexCode
                cmd.Parameters.Add("@ministry", SqlDbType.NVarChar, 100).Value = school.MinistryNumber
                cmd.Parameters.Add("@name", SqlDbType.NVarChar, 200).Value = school.SchoolName
                cmd.Parameters.Add("@db", SqlDbType.NVarChar, 128).Value = school.DatabaseName
                cmd.Parameters.Add("@order", SqlDbType.Int).Value = school.StageOrder
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Dim schools As List(Of ComplexSchoolEntry) = LoadComplexSchools()
        schools.Add(school)
        SaveComplexSchools(schools)
    End Sub

    ''' <summary>
    ''' True when the entry is the given school database and ministry number (ignoring case) and
    ''' the device key is the one the activation was saved with on this computer.
    ''' </summary>
    Private Function MatchesComplexSchoolEntry(entry As ComplexSchoolEntry, databaseName As String, ministryNumber As String, deviceKey As String) As Boolean
        If entry Is Nothing OrElse String.IsNullOrWhiteSpace(deviceKey) Then Return False
        Return String.Equals(entry.DatabaseName.Trim(), databaseName.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(entry.MinistryNumber.Trim(), ministryNumber.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(GetSystemSetting("PlatformActivationDeviceKey", "").Trim(), deviceKey.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Records in SystemSettings whether this copy works as a single school or a complex.
    ''' </summary>
    Private Sub SaveCurrentSchoolType(schoolType As String)
        SaveSystemSetting("SchoolType", schoolType)
    End Sub

#End Region

#Region "Subscriptions"

    ''' <summary>
    ''' The SMS and WhatsApp tabs show only this notice until the service is offered.
    ''' </summary>
    Private Function CreatePendingServiceTab(pendingText As String) As Control
        Dim notice As Panel = CreateCompactSubscriptionNote(pendingText, Color.FromArgb(247, 249, 252), Color.FromArgb(80, 95, 115), Color.FromArgb(215, 220, 228))
        notice.Dock = DockStyle.Top
        notice.Height = 64
        Return notice
    End Function

#End Region

End Class
