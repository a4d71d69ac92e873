' Shows modal FrmSmartMessage dialogs through one-line calls: each helper passes the text, an
' Arabic title and a message kind, waits for the dialog to close, then disposes the form.
Imports System.Windows.Forms

Public Module AppMsg

    Public Sub Success(messageText As String)
        Using f As New FrmSmartMessage(messageText, "تم بنجاح", FrmSmartMessage.MessageKind.Success)
            f.ShowDialog()
        End Using
    End Sub

    ' استدعاء مخصص مع عنوان افتراضي
    Public Sub Warning(messageText As String)
        Using f As New FrmSmartMessage(messageText, "تنبيه", FrmSmartMessage.MessageKind.Warning)
            f.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Brackets let the reserved word Error serve as this method's name.
    ''' </summary>
    Public Sub [Error](messageText As String)
        Using f As New FrmSmartMessage(messageText, "خطأ", FrmSmartMessage.MessageKind.Error)
            f.ShowDialog()
        End Using
    End Sub

    Public Sub Info(messageText As String)
        Using f As New FrmSmartMessage(messageText, "معلومة", FrmSmartMessage.MessageKind.Info)
            f.ShowDialog()
        End Using
    End Sub

    Public Function Confirm(messageText As String, Optional titleText As String = "تأكيد") As DialogResult
        Using f As New FrmSmartMessage(messageText, titleText, FrmSmartMessage.MessageKind.Confirm)
            ' Only Confirm returns the dialog result for callers to branch on, and Using still
            ' disposes the form after Return.
            Return f.ShowDialog()
        End Using
    End Function

End Module
