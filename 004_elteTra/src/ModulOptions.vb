' Reads one value out of a string like "/Name=value /Other=value", returning "" when the string is
' empty or the name is missing.
Option Compare Text
Public Module ModulOptions
    Public Function getOption(ByVal optionString As String, ByVal Bezeichnung As String) As String
        getOption = ""

        Try
            If optionString = "" Then Exit Function

            Dim PI As Integer
            Dim PI2 As Integer
            Dim temp As String

            PI = InStr(optionString, "/" & Bezeichnung & "=", vbTextCompare)
            If PI = 0 Then Exit Function

            ' Steps past the "/" and "=". For "/a=1 /b=x y", name "b" matches at 6, so the value
            ' starts at 9 and runs to the end, giving "x y". Name "a" stops before the " /" at 5,
            ' giving "1".
            PI = PI + Len(Bezeichnung) + 2
            PI2 = InStr(PI, optionString, " /", vbTextCompare)

            If PI2 = 0 Then
                temp = Mid(optionString, PI)
            Else
                temp = Mid(optionString, PI, PI2 - PI)
            End If

            getOption = Trim(temp)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function
End Module
