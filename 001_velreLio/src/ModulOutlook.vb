' Finds, starts or attaches to Outlook through COM and fills placeholders in mail items loaded
' from files. getOutlook first tries the running instance through getRunningOutlookApplication. If
' there is none, it launches the executable that getOutlookStartupPath reads from the registry and
' polls until Outlook registers. openOutlookMail reuses or creates an application, loads the file
' with openOutlookItem and can display the item. outlookMailPlatzhalterErsetzen then rewrites the
' header fields and, depending on the editor, either the Word document behind the inspector or the
' plain text body. Errors are reported through showError and come back as Nothing, False or an
' empty string instead of being thrown.
Option Compare Text

Imports System.Windows
Imports dalteVio
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatei
Imports elteTra.ModulString
Imports elteTra.ModulGlobaleVariablen
Imports elteTra.ModulMeldung
Imports elteTra.ModulSystem
Imports elteTra.ModulConstant
Imports Microsoft.Win32

Public Module ModulOutlook

    ''' <summary>
    ''' Only a file with the msg extension leads to an Outlook instance being created. The Finally
    ''' block quits and releases that instance whether or not an exception occurred.
    ''' </summary>
    Public Function checkMailVersendet(ByVal datei As String) As Boolean
        Dim outlookApp As Outlook.Application = Nothing
        Dim ergebnis As Boolean = False

        Try
            ' Option Compare Text makes this comparison case-insensitive, so a file ending in MSG
            ' passes as well.
            If getExtension(datei) <> "msg" Then Exit Try
            outlookApp = New Outlook.Application

        Catch ex As Exception
            showError(ex)
        Finally
            If Not outlookApp Is Nothing Then
                outlookApp.Quit()
                Call releaseComObject(outlookApp)
            End If
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Returns the loaded item as one of four item kinds, or Nothing for any other kind, a failed
    ''' load or an exception. isNewOutlook is ByRef so the caller learns whether Outlook was started
    ''' here and must be quit. outlookApp is ByVal, so an application obtained inside is not handed
    ''' back to the caller.
    ''' </summary>
    Public Function openOutlookMail(ByVal outlookApp As Outlook.Application, ByVal Datei As String, Optional ByVal outlookVisible As Boolean = True, Optional ByRef isNewOutlook As Boolean = False) As Object
        Dim outlookMail As Object = Nothing

        Try
            Dim outlookItem As Object

            If outlookApp Is Nothing Then
                outlookApp = getRunningOutlookApplication()
                If outlookApp Is Nothing Then
                    outlookApp = New Outlook.Application
                    isNewOutlook = True
                End If
            End If

            outlookItem = openOutlookItem(outlookApp, Datei)
            ' TypeName on a COM object yields the interface name, so an item of any other kind
            ' matches no case, leaves outlookMail as Nothing and is treated as unsupported.
            Select Case TypeName(outlookItem)
                Case "MailItem"
                    outlookMail = CType(outlookItem, Outlook.MailItem)
                Case "ReportItem"
                    outlookMail = CType(outlookItem, Outlook.ReportItem)
                Case "MeetingItem"
                    outlookMail = CType(outlookItem, Outlook.MeetingItem)
                Case "AppointmentItem"
                    outlookMail = CType(outlookItem, Outlook.AppointmentItem)
            End Select

            If outlookMail Is Nothing Then
                ' Only an Outlook started by this call is quit; an instance that was already
                ' running is left open.
                If isNewOutlook Then Call outlookApp.Quit()
                Exit Try
            Else
                If outlookVisible Then
                    ' Display is called through the concrete type because outlookMail is declared
                    ' as Object and each item interface declares its own Display.
                    Select Case TypeName(outlookItem)
                        Case "MailItem"
                            CType(outlookMail, Outlook.MailItem).Display()
                        Case "ReportItem"
                            CType(outlookMail, Outlook.ReportItem).Display()
                        Case "MeetingItem"
                            CType(outlookMail, Outlook.MeetingItem).Display()
                        Case "AppointmentItem"
                            CType(outlookMail, Outlook.AppointmentItem).Display()
                    End Select
                End If
            End If

        Catch ex As Exception
            showError(ex)
        End Try

        Return outlookMail
    End Function

    ''' <summary>
    ''' CreateItemFromTemplate loads the file as a new item. The result is Nothing when no
    ''' application is passed or the load throws.
    ''' </summary>
    Public Function openOutlookItem(ByVal outlookApp As Outlook.Application, ByVal Datei As String) As Object
        Dim outlookItem As Object = Nothing

        Try
            If outlookApp Is Nothing Then Exit Try
            outlookItem = outlookApp.CreateItemFromTemplate(Datei)

        Catch ex As Exception
            showError(ex)
        End Try

        Return outlookItem
    End Function

    ''' <summary>
    ''' GetObject with an omitted path attaches only to an instance that is already running and
    ''' throws if none runs. The empty Catch turns that into a silent Nothing, which callers treat
    ''' as the signal that Outlook is not running.
    ''' </summary>
    Public Function getRunningOutlookApplication() As Outlook.Application
        Dim outlookApp As Outlook.Application = Nothing

        Try
            outlookApp = CType(GetObject(, "Outlook.Application"), Outlook.Application)
        Catch ex As Exception
        End Try

        Return outlookApp
    End Function

    ''' <summary>
    ''' Returns a running Outlook, starting it if needed, or Nothing after a message to the user.
    ''' When no executable is found, the user is asked to start Outlook by hand. Cancel aborts, and
    ''' OK falls through to the same polling loop as an automatic start.
    ''' </summary>
    Public Function getOutlook() As Outlook.Application
        Dim outlookApp As Outlook.Application = Nothing
        Dim i As Integer = 1
        Dim execPfad As String

        Try
            outlookApp = getRunningOutlookApplication()

            If outlookApp Is Nothing Then
                execPfad = getOutlookStartupPath()
                If execPfad = "" OrElse Not existDatei(execPfad) Then
                    If aBMsgBoxX("Starten Sie bitte Outlook, bevor Sie fortfahren", MessageBoxButton.OKCancel, MessageBoxResult.Cancel) = MessageBoxResult.Cancel Then Exit Try
                Else
                    If Not openDokumentShell(execPfad, AppWinStyle.NormalFocus) Then Exit Try
                End If

' i starts at 1 and grows after each failed attach, so attach is tried 15 times with a one-second
' pause after each failure, about 15 seconds in all. After that, outlookApp stays Nothing.
During:
                Call appAktivieren(Process.GetCurrentProcess.Id)
                outlookApp = getRunningOutlookApplication()
                If outlookApp Is Nothing Then
                    System.Threading.Thread.Sleep(1000)
                    i += 1
                    If i <= 15 Then GoTo During
                End If

            End If

            If outlookApp Is Nothing Then
                Call aBMsgBox("Outlook wurde nicht gefunden")
            End If

        Catch ex As Exception
            showError(ex)
        End Try

        Return outlookApp
    End Function

    ''' <summary>
    ''' Each header field is passed as both source and target, so the replaced text is written back
    ''' into the mail property. The first failing replacement returns False, and fields already
    ''' processed keep their new values.
    ''' </summary>
    Public Function outlookMailPlatzhalterErsetzen(ByVal platzhalterObj As ClassPlatzhalterErsetzen, ByVal zeileOrg As ClassObjektRecord, ByVal zeileAlternative As ClassObjektRecord, ByVal outlookMail As Outlook.MailItem, Optional ByVal outlookVisible As Boolean = True) As Boolean
        Dim ergebnis As Boolean = False

        Try
            If outlookMail Is Nothing Then Exit Try
            If Not platzhalterObj.platzhalterErsetzenText(outlookMail.SentOnBehalfOfName, outlookMail.SentOnBehalfOfName, zeileOrg, zeileAlternative) Then Exit Try
            If Not platzhalterObj.platzhalterErsetzenText(outlookMail.To, outlookMail.To, zeileOrg, zeileAlternative) Then Exit Try
            If Not platzhalterObj.platzhalterErsetzenText(outlookMail.CC, outlookMail.CC, zeileOrg, zeileAlternative) Then Exit Try
            If Not platzhalterObj.platzhalterErsetzenText(outlookMail.BCC, outlookMail.BCC, zeileOrg, zeileAlternative) Then Exit Try
            If Not platzhalterObj.platzhalterErsetzenText(outlookMail.Subject, outlookMail.Subject, zeileOrg, zeileAlternative) Then Exit Try

            Dim inspector As Outlook.Inspector
            Dim worddoc As Word.Document

            ' When outlookVisible is False the inspector is not activated, but it is still needed
            ' to learn the editor type and reach the Word document.
            inspector = outlookMail.GetInspector
            If inspector Is Nothing Then Exit Try
            If outlookVisible Then inspector.Activate()

            ' Only the Word and plain-text editors get their body replaced. Other editor types
            ' leave the body as it is but still return True once the header fields are done.
            Select Case inspector.EditorType

                Case Outlook.OlEditorType.olEditorWord
                    worddoc = inspector.WordEditor
                    If Not wordPlatzhalterErsetzen(platzhalterObj, zeileOrg, zeileAlternative, worddoc, Nothing, typWordDokument.wordEMail, "", "") Then Exit Try
                    worddoc = Nothing

                Case Outlook.OlEditorType.olEditorText
                    If Not platzhalterObj.platzhalterErsetzenText(outlookMail.Body, outlookMail.Body, zeileOrg, zeileAlternative) Then Exit Try

            End Select

            ergebnis = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Resolves the executable from the COM registration. The default value of
    ''' Outlook.Application\CLSID gives the class id, and the default value of that class's
    ''' LocalServer32 key gives the server path. Returns an empty string when a key is missing or no
    ''' file exists at either candidate path.
    ''' </summary>
    Public Function getOutlookStartupPath() As String
        Dim ergebnis As String = ""

        Try
            Dim regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Outlook.Application\CLSID")
            If regKey Is Nothing Then Exit Try
            Dim outlookClsId As String = nzStr(regKey.GetValue(""))
            regKey.Close()
            regKey = Registry.ClassesRoot.OpenSubKey("CLSID\" & outlookClsId & "\LocalServer32")
            If regKey Is Nothing Then Exit Try
            Dim outlookPath As String = nzStr(regKey.GetValue(""))
            regKey.Close()
            If Not existDatei(outlookPath) Then
                ' For example, C:\Program Files (x86)\X\app.exe is tried as C:\Program
                ' Files\X\app.exe when the first path does not exist.
                outlookPath = outlookPath.Replace("\Program Files (x86)\", "\Program Files\") ' für 64-bit Windows
                If Not existDatei(outlookPath) Then
                    ergebnis = ""
                    Exit Try
                End If
            End If
            ergebnis = outlookPath

        Catch ex As Exception
            showError(ex)
        End Try

        Return ergebnis
    End Function

End Module
