''' <summary>
''' Database_SQL keeps one of these; nothing is called on it.
''' </summary>
Public Class CommaSeparatedList
End Class
