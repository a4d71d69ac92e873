Public Class ActivationApiResult
    Inherits Object
End Class
