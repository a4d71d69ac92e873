Public Class CheckedComboBox
    Inherits ComboBox
End Class
