Namespace Global.zkemkeeper
    Public Class CZKEM
    End Class
End Namespace
