' Prepares phone numbers for telephony. It finds the local country dialling prefix, preferring the
' TAPI CountryCode option and falling back to the Windows locale, and uses it to turn
' international numbers into national ones. It also sets the TAPI component's serial number at
' runtime. Errors are reported through showError, and the functions then return empty strings.
Option Compare Text

Imports elteTra
Imports System.Globalization
Imports Traysoft.AddTapi

Public Module ModulTelefon

#Region "aus Kernel32.dll nötige Funktionen auslesen, welche wir zum Ermitteln der länderspzifischen vorwahl wissen müssen"
    ' Used to call GetLocalInfo and get the country code information.
    Private Declare Function GetLocaleInfo Lib "kernel32" _
                    Alias "GetLocaleInfoA" _
                    (ByVal LCID As Integer, _
                    ByVal LCType As Integer, _
                    ByVal lpLCData As String, _
                    ByVal cchData As Integer) _
                    As Integer

    'Bestimmen der aktuellen Landesvorwahl
    Public Function landesVorwahlBestimmenSystem() As String
        Dim txt As String
        Dim nLen As Integer
        Dim LocID As Integer

        'Values for the call
        Const LOCALE_ICOUNTRY = 5 'Country Code.

        Dim sResult As String = ""
        txt = ""
        Try
            ' Get the local ID for the current locale setting.
            LocID = CultureInfo.CurrentCulture.LCID
            ' The first call, with an empty buffer, only returns the length needed including the
            ' terminating null. The second call fills a buffer of that size. The last character is
            ' dropped and 00 is put in front, so a code 41 gives length 3 and the result 0041.
            nLen = GetLocaleInfo(LocID, LOCALE_ICOUNTRY, txt, Len(txt))
            If nLen > 0 Then
                txt = Space$(nLen)
                nLen = GetLocaleInfo(LocID, LOCALE_ICOUNTRY, txt, Len(txt))
                If nLen > 0 Then
                    sResult = "00" & Left$(txt, nLen - 1)
                End If
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        landesVorwahlBestimmenSystem = sResult
    End Function

#End Region

    Public Function telefonNummerBereinigen(ByVal nummer As String, Optional ByVal führendeNullenAbschneiden As Boolean = True, Optional ByVal eigeneLandesvorwahlAbschneiden As Boolean = True) As String
        Dim txt As String = ""
        ' The result starts empty, so an exception returns an empty string.
        telefonNummerBereinigen = ""
        Try

            ' A leading plus becomes 00 before non-digits are removed, so both notations compare
            ' equally against the prefix.
            If Left$(nummer, 1) = "+" Then nummer = "00" & Mid(nummer, 2)
            txt = getZahlen(nummer)
            If eigeneLandesvorwahlAbschneiden Then
                Dim vorwahlBinnenAnderland As String = landesVorwahlBestimmen()
                ' If the number starts with the local prefix, that prefix is replaced by a single
                ' 0. With prefix 0041, +41 44 12 becomes the digits 00414412 and then 04412. An
                ' empty prefix matches every number, so a 0 is put in front.
                If Left(txt, vorwahlBinnenAnderland.Length) = vorwahlBinnenAnderland Then
                    txt = "0" & Mid(txt, vorwahlBinnenAnderland.Length + 1)
                End If
            End If
            If führendeNullenAbschneiden Then txt = cutLeadingZero(txt)
            telefonNummerBereinigen = txt
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

#Region "TAPI Server"
    Public Sub setTapiSerial()
        Try
            'wir setzen den Seriennummer dynamisch, da wir da unter umständen Probleme bekommen und wir keinen Zugriff auf die Registry haben
            TapiApp.SerialNumber = "{addtapi-serial-number}"
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

    Public Function landesVorwahlBestimmen() As String
        Dim kundenVorwahl As String = ""
        Try

            'erst in den optionen schauen, zuletzt wo gemacht
            kundenVorwahl = nzStr(ModulSystem.actOptionsAllgemein.getOption("TAPI", "CountryCode", dbFeldTyp.typText, ""))

            If kundenVorwahl = "" Then
                kundenVorwahl = landesVorwahlBestimmenSystem()
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return kundenVorwahl
    End Function
End Module
