Option Compare Text
Option Strict Off

Imports System.Security.Cryptography
Imports elteTra


Public Module ModulPasswords

    ''' <summary>
    ''' Declared Friend, so only this assembly can read this fixed string.
    ''' </summary>
    Friend Function getProgramPassword() As String
        Dim password As String = ""

        Try

            password = "PROGRAM-PASSWORD-PLACEHOLDER"

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return password
    End Function

    ''' <summary>
    ''' The strato flag chooses between two fixed strings, and kennwortAnpassen always passes True.
    ''' </summary>
    Friend Function getFtpPassword(strato As Boolean) As String
        Dim password As String = ""

        Try

            If strato Then

                password = "FTP-PASSWORD-PLACEHOLDER-1"

            Else

                password = "FTP-PASSWORD-PLACEHOLDER-2"

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return password
    End Function

    Friend Function getSoftfairPassword() As String
        Dim password As String = ""

        Try

            password = "SOFTFAIR-PASSWORD-PLACEHOLDER"

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return password
    End Function

    ''' <summary>
    ''' Resolves a configured password. With Option Compare Text the four brace tokens match
    ''' regardless of case and are replaced by their getters. Any other value goes through
    ''' konvertString, and an exception yields an empty string.
    ''' </summary>
    Public Function kennwortAnpassen(kennwort As String) As String
        Dim newKennwort As String = ""

        Try

            Select Case kennwort
                Case "{database-password}"
                    newKennwort = getDatabasePassword()

                Case "{program-password}"
                    newKennwort = getProgramPassword()

                Case "{ftp-password}"
                    newKennwort = getFtpPassword(True)

                Case "{softfair-password}"
                    newKennwort = getSoftfairPassword()

                Case Else
                    newKennwort = konvertString(kennwort)

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return newKennwort
    End Function

    ''' <summary>
    ''' Builds a string from the cosine of datum.Ticks, passes it through getZeichen and cuts it to
    ''' its first 10 characters. Ticks include the time of day, so two Date values give the same
    ''' result only when both date and time match. An exception yields an empty string.
    ''' </summary>
    Public Function getTagesKennwort(datum As Date) As String
        Dim kennwort As String = ""

        Try

            kennwort = Left(getZeichen(nzStr(Math.Cos(datum.Ticks))), 10)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return kennwort
    End Function

End Module
