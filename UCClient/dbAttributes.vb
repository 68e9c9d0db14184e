'Named by 008's Imports only; it holds nothing
Public Class dbAttributes
End Class
