''' <summary>
''' Holds a binding string with a ClassRecht and answers open and change checks by comparing its
''' stored values with typRecht.erlaubt; copy builds a new instance from the same string and
''' actRecht.copy.
''' </summary>
Public Class ClassEigenschaftRecht
    Public actGebundenAn As String
    Public actRecht As ClassRecht

    Public Sub New(ByVal gebundenAn As String, ByVal recht As ClassRecht)
        actGebundenAn = gebundenAn
        actRecht = recht
    End Sub

    Public Function getRechtÖffnen() As Boolean
        ' Only erlaubt counts; erben or any other value means no access.
        getRechtÖffnen = actRecht.actOpen = typRecht.erlaubt
    End Function

    Public Function getRechtÄndern() As Boolean
        ' As with opening, only erlaubt grants change access; erben gives False.
        getRechtÄndern = actRecht.actChange = typRecht.erlaubt
    End Function

    Public Function copy() As ClassEigenschaftRecht
        copy = New ClassEigenschaftRecht(actGebundenAn, actRecht.copy)
    End Function
End Class
