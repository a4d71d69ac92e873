Public Class UsersManagementRoundedPanel
    Inherits Panel
End Class
