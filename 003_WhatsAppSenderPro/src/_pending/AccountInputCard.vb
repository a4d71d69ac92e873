Public Class AccountInputCard
    Inherits Panel
End Class
