''' <summary>
''' Shared, program-wide table of Translation objects keyed by string.
''' </summary>
Module modTranslation
    Public trPool As New Dictionary(Of String, Translation)
End Module
