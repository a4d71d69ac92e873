Public Class StandardTimePickerHost
    Inherits Control
End Class
