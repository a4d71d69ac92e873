''' <summary>
''' The drop-down type of the unified-send screen's class and subject pickers (fields declared in
''' UC_SendUnifiedMessage.2.vb). Nothing reads or fills those fields, so it adds nothing to ComboBox.
''' </summary>
Public Class CheckedComboBox
    Inherits ComboBox
End Class
