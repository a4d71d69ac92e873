''' <summary>
''' Hosts a standard time-only DateTimePicker (up/down arrows, no calendar) that fills the host.
''' Value is the picker's value; FocusPicker moves the focus into the picker.
''' </summary>
Public Class StandardTimePickerHost
    Inherits UserControl

    Private ReadOnly picker As New DateTimePicker() With {
        .Dock = DockStyle.Fill,
        .Format = DateTimePickerFormat.Time,
        .ShowUpDown = True
    }

    Public Sub New()
        Height = picker.PreferredHeight
        Controls.Add(picker)
    End Sub

    Public Property Value As Date
        Get
            Return picker.Value
        End Get
        Set(value As Date)
            picker.Value = value
        End Set
    End Property

    Public Sub FocusPicker()
        picker.Focus()
    End Sub
End Class
