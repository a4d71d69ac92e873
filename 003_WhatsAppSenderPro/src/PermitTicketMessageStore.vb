' Keeps one short message text in a single-row SQL Server table whose key, SettingId, is always 1.
' Loading returns an empty string when the table is missing or any database error occurs. Saving
' creates the table and widens the column if needed, then writes the row, all in one transaction.
' Reads therefore work before the first save.
Imports System.Data.SqlClient

Public NotInheritable Class PermitTicketMessageStore
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The existence check runs first so that a new database gives "" instead of an error. The
    ''' catch also turns connection failures into "".
    ''' </summary>
    Public Shared Function LoadMessage() As String
        Try
            Using conn As New SqlConnection(ModuleConnection.ConnectionString)
                conn.Open()
                Using existsCmd As New SqlCommand("SELECT CASE WHEN OBJECT_ID(N'dbo.Zenletra7PermitTicketMessage',N'U') IS NULL THEN 0 ELSE 1 END", conn)
                    If Convert.ToInt32(existsCmd.ExecuteScalar()) = 0 Then
                        Return ""
                    End If
                End Using
                Using cmd As New SqlCommand("SELECT TOP (1) MessageText FROM dbo.Zenletra7PermitTicketMessage WHERE SettingId=1", conn)
                    Dim result = cmd.ExecuteScalar()
                    Return If(result Is Nothing OrElse result Is DBNull.Value, "", Convert.ToString(result)).Trim()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Public Shared Sub SaveMessage(value As String)
        Dim text = If(value, "").Trim()
        ' The limit matches the NVARCHAR(320) column and the parameter size. It is checked after
        ' trimming, so surrounding spaces do not count.
        If text.Length > 320 Then Throw New ArgumentException("العبارة يجب ألا تزيد عن 320 حرفاً.")
        Using conn As New SqlConnection(ModuleConnection.ConnectionString)
            conn.Open()
            Using tx = conn.BeginTransaction()
                Using migrate As New SqlCommand("IF OBJECT_ID(N'dbo.Zenletra7PermitTicketMessage', N'U') IS NULL BEGIN CREATE TABLE dbo.Zenletra7PermitTicketMessage (SettingId TINYINT NOT NULL PRIMARY KEY, MessageText NVARCHAR(320) NOT NULL, UpdatedAtUtc DATETIME2 NOT NULL DEFAULT SYSUTCDATETIME()) END", conn, tx)
                    migrate.ExecuteNonQuery()
                End Using
                ' COL_LENGTH reports bytes, and NVARCHAR(320) takes 640. A narrower column, for
                ' example NVARCHAR(100) at 200 bytes, is widened to 320 characters.
                Using migrateColumn As New SqlCommand("IF COL_LENGTH(N'dbo.Zenletra7PermitTicketMessage',N'MessageText') < 640 ALTER TABLE dbo.Zenletra7PermitTicketMessage ALTER COLUMN MessageText NVARCHAR(320) NOT NULL", conn, tx)
                    migrateColumn.ExecuteNonQuery()
                End Using
                ' Update-then-insert keeps a single row with SettingId 1. The insert runs only
                ' when the update matched nothing, and the column default fills UpdatedAtUtc.
                Using update As New SqlCommand("UPDATE dbo.Zenletra7PermitTicketMessage SET MessageText=@MessageText, UpdatedAtUtc=SYSUTCDATETIME() WHERE SettingId=1; IF @@ROWCOUNT=0 INSERT INTO dbo.Zenletra7PermitTicketMessage (SettingId, MessageText) VALUES (1, @MessageText);", conn, tx)
                    update.Parameters.Add("@MessageText", SqlDbType.NVarChar, 320).Value = text
                    update.ExecuteNonQuery()
                End Using
                ' Without Commit, disposing the transaction rolls it back, so table creation,
                ' widening and the write succeed or fail together.
                tx.Commit()
            End Using
        End Using
    End Sub
End Class
