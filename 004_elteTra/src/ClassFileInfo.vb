''' <summary>
''' Holds the file properties that getFileInfo fills in: timestamps, size, read-only flag and
''' version string.
''' </summary>
Public Class ClassFileInfo
    Public actÄnderungsDatum As Date
    Public actLänge As Long
    Public actSchreibschutz As Boolean
    Public actVersion As String
    Public actErstellungsDatum As Date
End Class
