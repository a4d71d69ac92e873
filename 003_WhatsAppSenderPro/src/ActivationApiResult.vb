''' <summary>
''' The wizard's activation outcome (Success, Message, SchoolName). It is the school-session result
''' the activation call returns, so the two carry the same fields.
''' </summary>
Public Class ActivationApiResult
    Inherits Zenletra7SchoolSessionResult
End Class
