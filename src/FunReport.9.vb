Partial Public Class FunReport

End Class
