' Groups general helpers: starting processes (optionally elevated), relaunching the main program
' with its command line, a small text literal format, centimetre conversions, byte-size text and
' digit extraction. The literal routines work as a pair. objToString writes null, true/false,
' quoted strings with doubled quotes, #dates# and invariant-culture numbers. getNextObj walks a
' text with a ByRef 1-based position, using jumpWhiteSpaces and jumpObjekt to find each token, and
' stringToObj turns the token back into a value. Every routine catches exceptions, reports them
' through showError and returns its default value.
Option Compare Text

Imports elteTra
Imports System.Globalization


Public Module ModulSonstiges2

#Region "deklarationen"
    Public Const actServerHilfeDatei As String = "aBServer_Manual_German.pdf"
#End Region

    Public Sub executeCommand(ByVal command As String, Optional ByVal arguments As String = "", Optional ByVal workingDirectory As String = "", Optional ByVal waitForExit As Boolean = False, Optional ByVal hideWindow As Boolean = False, Optional ByVal runAsAdministrator As Boolean = False)

        Try
            'run command
            Dim psi As New ProcessStartInfo(command)
            ' Unless run as administrator, the process is started directly, not through the shell,
            ' so command has to name an executable rather than a document.
            psi.UseShellExecute = False
            If workingDirectory <> "" Then psi.WorkingDirectory = workingDirectory
            ' Arguments are appended after a blank, so the argument string always starts with one
            ' leading space.
            If arguments <> "" Then psi.Arguments &= " " & arguments
            If hideWindow Then psi.WindowStyle = ProcessWindowStyle.Hidden
            If runAsAdministrator Then
                ' Elevation is requested only when the OS major version is 6 or higher. It needs
                ' shell execution with the runas verb, which shows the UAC prompt; on older
                ' systems the flag has no effect.
                If Environment.OSVersion.Version.Major >= 6 Then
                    psi.UseShellExecute = True
                    psi.Verb = "runas"
                End If
            End If


            Dim mainProcess As Process = Diagnostics.Process.Start(psi)
            ' The call blocks until the started process has ended only when waitForExit is set.
            If waitForExit Then mainProcess.WaitForExit()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub startMainProgram(Optional ByVal flagNeuanmeldung As Boolean = False)
        Try
            Dim cmdLine As String = ModulSystem.getCmdLine

            ' For a new login, or when the password option equals the adjusted fixed password,
            ' every /user= is renamed to /userOld= (ignoring case). The user is then passed on
            ' under the other option name.
            If flagNeuanmeldung Or getOption(cmdLine, "password") = kennwortAnpassen("{database-password}") Then cmdLine = textErsetzen(cmdLine, "/user=", "/userOld=", CompareMethod.Text)

            'exeName unterstützen (nach Neuanmeldung)
            Dim exeName As String = getOption(ModulSystem.getCmdLine, "exeName")
            If exeName = "" Then exeName = "aBMainFX.exe"

            Process.Start(ModulSystem.InstallPfad(False) & "\" & exeName, cmdLine & " /noAutoStart=1")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#Region "Objekt und String"
    Public Function guidToString(ByVal uid As Object) As String
        Dim ausgabe As String = ""
        Try
            ' Only a boxed Guid yields text; Nothing or any other type returns an empty string.
            If Not uid Is Nothing AndAlso uid.GetType Is GetType(Guid) Then
                Dim uid2 As Guid = uid
                ausgabe = uid2.ToString
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return ausgabe
    End Function

    Public Function countZeichen(ByVal Text As String, ByVal zeichen As String) As Integer
        Dim count As Integer = 0
        Try
            ' Compares each single character with zeichen. Under Option Compare Text the match
            ' ignores case, and a zeichen longer than one character never matches.
            For i As Integer = 1 To Text.Length
                If Mid(Text, i, 1) = zeichen Then
                    count += 1
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return count
    End Function

    Public Function getNextObj(ByVal text As String, ByRef pos As Integer, Optional ByRef unbekannt As Boolean = False) As Object
        Dim obj As Object = Nothing
        Try
            'ende/anfang des Objektes feststellen
            jumpWhiteSpaces(text, pos)
            Dim startPos As Integer = pos
            Dim endeZeichen As String = Mid(text, pos, 1)
            If endeZeichen = """" Or endeZeichen = "#" Then
                pos += 1
                jumpObjekt(text, pos, endeZeichen, endeZeichen = """")
            Else
                While pos <= text.Length
                    Dim s As String = Mid(text, pos, 1)
                    ' An unquoted token such as a number, null or true ends at the first
                    ' whitespace, at a closing parenthesis, or at the end of the text.
                    If s = ")" OrElse isWhiteSpace(s) Then Exit While
                    pos += 1
                End While
            End If

            obj = stringToObj(Mid(text, startPos, pos - startPos), unbekannt)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Starts just inside the token and leaves pos one past the closing delimiter. If no delimiter
    ''' follows, pos ends at text.Length + 1.
    ''' </summary>
    Public Sub jumpObjekt(ByVal text As String, ByRef pos As Integer, ByVal endZeichen As String, Optional ByVal codedZeichen As Boolean = False)
        Try
            While pos <= text.Length
                Dim s As String = Mid(text, pos, 1)
                pos += 1

                ' With codedZeichen set, a delimiter directly followed by another delimiter does
                ' not end the token; the pair is skipped.
                If codedZeichen AndAlso s = endZeichen AndAlso Mid(text, pos, 1) = endZeichen Then pos += 1 : Continue While
                If s = endZeichen AndAlso (Not codedZeichen OrElse Mid(text, pos, 1) <> endZeichen) Then Exit While
            End While
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Stops at the first character that isWhiteSpace rejects, or at text.Length + 1.
    ''' </summary>
    Public Sub jumpWhiteSpaces(ByVal text As String, ByRef pos As Integer)
        Try
            While pos <= text.Length AndAlso isWhiteSpace(Mid(text, pos, 1))
                pos += 1
            End While
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function objToString(ByVal obj As Object) As String
        Dim text As String = ""

        Try
            If obj Is Nothing Then
                text = "null"
            ElseIf obj.GetType Is GetType(Integer) Or obj.GetType Is GetType(Short) Then
                text = CType(obj, Integer).ToString("G", getCultureInvariant)
            ElseIf obj.GetType Is GetType(Double) Then
                Dim dblwert As Double = CType(obj, Double)
                text = dblwert.ToString("G", getCultureInvariant)
                ' Whole doubles get .0 appended so that stringToObj reads them back as Double, not
                ' Integer: 3.0 prints as 3 and becomes 3.0. A value like 1E+20 keeps its E, and
                ' NaN and infinity are left unchanged.
                If Not Double.IsNaN(dblwert) AndAlso Not Double.IsInfinity(dblwert) AndAlso text.IndexOfAny(New Char() {"."c, "E"c}) < 0 Then text &= ".0"
            ElseIf obj.GetType Is GetType(Date) Then
                Dim dateWert As Date = CDate(obj)
                Dim format As String
                If dateWert.Year = 0 Then
                    format = "G"
                ElseIf dateWert.TimeOfDay = TimeSpan.Zero Then
                    format = "d"
                Else
                    format = "G"
                End If
                text = "#" & dateWert.ToString(format, getCultureInvariant) & "#"
            ElseIf obj.GetType Is GetType(String) Then
                ' Inner quotes are doubled, which matches the unescaping in stringToObj and the
                ' pair skipping in jumpObjekt.
                text = """" & CStr(obj).Replace("""", """""") & """"
            ElseIf obj.GetType Is GetType(Boolean) Then
                If CBool(obj) Then
                    text = "true"
                Else
                    text = "false"
                End If
            Else
                text = "<Unbekannter Datentyp>"
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return text
    End Function

    Public Function stringToObj(ByVal text As String, Optional ByRef unbekannt As Boolean = False) As Object
        Dim obj As Object = Nothing
        Try
            'bool
            Select Case text
                Case "null" : Return Nothing
                Case "true" : Return True
                Case "false" : Return False
            End Select

            Dim anfangsZeichen As String = Mid(text, 1, 1)
            Dim anfangsZeichenExtra As String = Mid(text, 2, 1)
            Dim endeZeichen As String = Mid(text, text.Length, 1)

            If anfangsZeichen = """" And endeZeichen = """" Then
                obj = Mid(text, 2, text.Length - 2).Replace("""""", """")
            ElseIf anfangsZeichen = "#" And endeZeichen = "#" Then
                text = Mid(text, 2, text.Length - 2)
                obj = DateTime.Parse(text, getCultureInvariant)
            ElseIf istGanzeZahl(anfangsZeichen, True) OrElse ((anfangsZeichen = "-" OrElse anfangsZeichen = "+") AndAlso istGanzeZahl(anfangsZeichenExtra, True)) Then
                If text.Contains(".") OrElse text.Contains("E") Then
                    obj = Double.Parse(text, getCultureInvariant)
                Else
                    obj = CInt(text)
                End If
            Else
                obj = text 'nicht zuordenbar, als Text ausgeben
                ' unbekannt is only ever set to True here and never reset, so callers must start
                ' it at False.
                unbekannt = True
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return obj
    End Function

    Public Function getCultureInvariant() As CultureInfo
        Return CultureInfo.InvariantCulture
    End Function
#End Region

#Region "Maßeinheiten"
    Public Function cmToTwips(ByVal cm As Double) As Integer
        Dim twips As Integer = 0
        Try
            ' Uses 567 twips per centimetre (1440 per inch divided by 2.54, rounded), so 2 cm
            ' gives 1134.
            twips = CInt(cm * 567)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return twips
    End Function

    Public Function cmToPixel(ByVal cm As Double) As Integer
        Dim pixel As Integer = 0
        Try
            ' Uses 38 pixels per centimetre, close to 96 dpi, so 2.5 cm gives 95.
            pixel = CInt(cm * 38)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return pixel
    End Function

    Public Function getWertAlsString(ByVal wert As Long) As String
        Dim ausgabe As String = ""
        Try
            Dim bez, txt As String
            ' Uses binary thresholds. Below 1024 the raw byte count is shown. Below 1024² the
            ' value is shown as whole kilobytes rounded by CInt, so 1536 gives 2 KB. Larger values
            ' use megabytes or gigabytes with the Standard named format. Negative values fall into
            ' the Byte case.
            If wert < 1024 Then
                bez = "Byte"
                txt = wert
            ElseIf wert < 1048576 Then
                bez = "KB"
                txt = CInt(CDbl(wert) / 1024)
            ElseIf wert < 1073741824 Then
                bez = "MB"
                txt = Format(CStr(CDbl(wert) / 1048576), "Standard")
            Else
                bez = "GB"
                txt = Format(CStr(CDbl(wert) / 1073741824), "Standard")
            End If

            ausgabe = txt & " " & bez
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return ausgabe
    End Function
#End Region

#Region "Zahlen aus einem String extrahieren"
    Public Function getZahlen(ByVal Text As String) As String
        Dim txt As String = ""
        Try
            For i As Integer = 1 To Len(Text)
                Dim be As String = Mid(Text, i, 1)
                ' Keeps only the characters 0 to 9, in order, so +1 (23) 45 becomes 12345.
                If be >= "0" And be <= "9" Then
                    txt += be
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return txt
    End Function
#End Region

End Module
