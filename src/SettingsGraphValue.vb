''' <summary>
''' Setting that wraps one GraphingLineSettings value for a graph line.
''' </summary>
Public Class SettingsGraphValue
    Inherits ASetting

    Public Property GraphLineSettings As GraphingLineSettings

End Class
