'Named by UCDirectory's Imports only; it holds nothing
Public Class dbAttributes
End Class
