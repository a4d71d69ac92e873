Public Class UserPermissionsRoundedPanel
    Inherits Panel
End Class
