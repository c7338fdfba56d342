''' <summary>
''' Holds two public string fields, hrspilot and hrsatc, and has no logic of its own.
''' </summary>
Public Class tpcrating
    Public hrspilot As String
    Public hrsatc As String

End Class
