Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Activates this copy from the activation dialog. The code must read V7-, the school code,
    ''' then two groups of six characters without I, O, 0 and 1. The server call runs off the UI
    ''' thread; only an accepted activation writes the activation settings and the school identity
    ''' and shows the success dialog. Every refusal is shown and returns False.
    ''' </summary>
    Private Async Function ActivateCentralPlatformWithSchoolCode(schoolCode As String,
                                                                 activationCode As String,
                                                                 txtSchoolCode As TextBox,
                                                                 txtActivationCode As TextBox,
                                                                 btnActivate As Button) As Task(Of Boolean)
        schoolCode = If(schoolCode, "").Trim()
        activationCode = If(activationCode, "").Trim().ToUpperInvariant()

        Dim pattern As String = "^V7-" & Regex.Escape(schoolCode) & "-[ABCDEFGHJKLMNPQRSTUVWXYZ23456789]{6}-[ABCDEFGHJKLMNPQRSTUVWXYZ23456789]{6}$"
        If Not Regex.IsMatch(activationCode, pattern, RegexOptions.IgnoreCase) Then
            AppMsg.Warning("صيغة كود التفعيل غير صحيحة." & vbCrLf & "يجب أن يكون مثل:" & vbCrLf & "V7-" & schoolCode & "-XXXXXX-XXXXXX")
            txtActivationCode.Focus()
            txtActivationCode.SelectAll()
            Return False
        End If

        Try
            Dim schoolName As String = ""
            Dim message As String = ""
            Dim activated As Boolean = Await Task.Run(Function() ActivatePlatformCopy(schoolCode, activationCode, schoolName, message))
            If Not activated Then
                AppMsg.Warning(message)
                Return False
            End If

            SaveSystemSetting("PlatformActivated", "1")
            SaveSystemSetting("PlatformActivationSchoolCode", schoolCode)
            SaveSystemSetting("PlatformActivationSchoolName", schoolName)
            SaveSystemSetting("PlatformActivationDeviceKey", GetPlatformDeviceKey())
            SaveSystemSetting("PlatformActivationDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
            SaveActivatedSchoolIdentity(schoolCode, schoolName)
            ShowPlatformActivationSuccessDialog(schoolName, schoolCode)
            Return True
        Catch ex As Exception
            AppMsg.Error("تعذر الاتصال بخدمة التفعيل." & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A soft shadow inside the card's edge: depth rounded outlines, darkest (alpha) at the edge
    ''' and fading to nothing inward.
    ''' </summary>
    Private Sub DrawCardShadow(g As Graphics, card As Control, depth As Integer, alpha As Integer)
        g.SmoothingMode = SmoothingMode.AntiAlias
        For i As Integer = 0 To depth - 1
            Dim rect As New Rectangle(i, i, card.Width - 1 - i * 2, card.Height - 1 - i * 2)
            If rect.Width <= 0 OrElse rect.Height <= 0 Then Exit For
            Using pen As New Pen(Color.FromArgb(alpha * (depth - i) \ depth, Color.Black), 1)
                Using path = CreateActivationRoundedPath(rect, Math.Max(1, 10 - i))
                    g.DrawPath(pen, path)
                End Using
            End Using
        Next
    End Sub

    Private Function GetCardPath(card As Control, radius As Integer) As GraphicsPath
        Return CreateActivationRoundedPath(New Rectangle(0, 0, card.Width - 1, card.Height - 1), radius)
    End Function

End Class
