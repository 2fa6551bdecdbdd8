Partial Public Class IBAddinTWS

End Class
