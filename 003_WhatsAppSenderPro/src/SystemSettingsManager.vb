Imports System.Data.SqlClient

''' <summary>
''' Holds the SystemSettings rows of the active school database as they were last loaded.
''' </summary>
Public Class SystemSettingsManager

    ''' <summary>
    ''' Keys are compared without regard to case, so a lookup for "schoolcoordinates" finds the
    ''' entry "SchoolCoordinates". The dictionary object itself never changes; only its contents are
    ''' replaced on each load.
    ''' </summary>
    Public Shared ReadOnly Property Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub LoadSystemSettings()
        ' Cleared first so that a row deleted from the table does not survive a reload. If opening
        ' or reading then throws, the dictionary is left empty or only partly filled.
        Settings.Clear()

        Using conn As New SqlConnection(ModuleConnection.ConnectionString)
            conn.Open()

            Using cmd As New SqlCommand("SELECT SettingName, SettingValue FROM SystemSettings", conn)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        ' Names are trimmed, and a later row whose name differs only in case or
                        ' spacing overwrites an earlier one. A NULL value becomes "".
                        Settings(Convert.ToString(reader("SettingName")).Trim()) = Convert.ToString(reader("SettingValue"))
                    End While
                End Using
            End Using
        End Using
    End Sub

End Class
