' Holds one command's ID, info text, image index and modification-right flag.
Imports elteTra.ModulObjTypConst

Public Class ClassBefehl
    Public actID As typBefehl
    Public actÄnderungsrecht As Boolean
    Public actInfo As String
    Public actBildIndex As String
End Class
