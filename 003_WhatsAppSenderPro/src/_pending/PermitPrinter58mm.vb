Public Class PermitPrinter58mm
    Inherits Object
End Class
