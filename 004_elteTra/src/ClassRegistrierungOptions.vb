' Reads, writes and deletes typed options in the per-user settings store used by Visual Basic's
' GetSetting, SaveSetting and DeleteSetting, under the application name given to the constructor.
' Values are stored as strings made by dataToString and parsed back by stringToData.
' checkRegKeyVorhanden opens the same location directly, HKEY_CURRENT_USER\Software\VB and VBA
' Program Settings\<application>\<section>, because GetSetting cannot tell a missing value from
' its default.
Option Compare Text

Public Class ClassRegistrierungOptions

    Private actHauptOrdner As String

    Sub New(ByVal registrierungOrdner As String)
        Try
            actHauptOrdner = registrierungOrdner
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Public Function getOption(ByVal abschnitt As String, ByVal feld As String, ByVal typ As dbFeldTyp, ByVal standard As Object) As Object
        Dim ergObj As Object = Nothing
        Try
            ' The default is passed in the string form, so a missing value also goes through
            ' stringToData. A stored string that fails to parse yields standard itself.
            If Not stringToData(GetSetting(actHauptOrdner, abschnitt, feld, dataToString(standard, typ, True, False)), typ, ergObj) Then
                ergObj = standard
            End If
        Catch ex As Exception
            showError(ex, 0)
        End Try

        Return ergObj
    End Function

    Public Sub setOption(ByVal abschnitt As String, ByVal feld As String, ByVal typ As dbFeldTyp, ByVal Daten As Object)
        Try
            SaveSetting(actHauptOrdner, abschnitt, feld, dataToString(Daten, typ, True, False))
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Public Sub delOption(ByVal abschnitt As String, ByVal feld As String)
        Try
            DeleteSetting(actHauptOrdner, abschnitt, feld)
        Catch ex As ArgumentException
            'existiert nicht - ok
        Catch ex As Exception
            showError(ex, 0)
        End Try
    End Sub

    Function checkRegKeyVorhanden(ByVal abschnitt As String, ByVal feld As String) As Boolean
        Dim erg As Boolean = False
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\" & actHauptOrdner & "\" & abschnitt)
            If key Is Nothing Then Exit Try

            Dim names() As String = key.GetValueNames
            If names Is Nothing OrElse names.Length = 0 Then Exit Try

            For Each name As String In names
                ' Names are matched case-insensitively under Option Compare Text.
                If name = feld Then
                    erg = True
                    Exit Try
                End If
            Next
        Catch ex As Exception
            showError(ex, 0)
        Finally
            ' Runs on every exit, including the Exit Try paths.
            If key IsNot Nothing Then key.Close()
        End Try
        Return erg
    End Function

End Class
