' Collects small helpers: opening a wait window, activating another application by process ID,
' creating a task or appointment linked to a document, password-protecting PDF files, and reading
' the default search mode from a user option. PDF locking exists in two forms, one through the
' native PDFLock.dll entry point and one through PdfSharp security settings. Each helper reports
' exceptions through showError and returns Nothing or False instead of throwing, except
' appAktivieren, which fails silently.
Option Compare Text

Imports elteTra
Imports dalteVio
Imports System.Runtime.InteropServices

Public Module ModulSonstiges

    ''' <summary>
    ''' Native entry point, using ANSI strings by default for a Declare statement. The trailing
    ''' integer flags are permissions, where 0 forbids and 1 allows, as the comments in SetLockPDF
    ''' state.
    ''' </summary>
    Public Declare Function SetPDFlocked Lib "PDFLock.dll" (ByVal FileName As String, ByVal mp As String, ByVal up As String, ByVal enc As String, ByVal print As Integer, ByVal copy As Integer, ByVal change As Integer, ByVal fill As Integer, ByVal comm As Integer, ByVal cont As Integer, ByVal doca As Integer, ByVal prlow As Integer) As Integer

    ''' <summary>
    ''' Shows the wait window modelessly with Show, so the caller keeps running and is responsible
    ''' for closing the returned window. It returns Nothing on error.
    ''' </summary>
    Public Function openWait(ByVal vaterWindow As Windows.Window, ByVal info As String, ByVal anzahl As Integer) As FormularWait
        Dim wait As FormularWait = Nothing
        Try
            wait = New FormularWait(vaterWindow, info, anzahl)
            wait.Show()

        Catch ex As Exception
            showError(ex)
        End Try

        Return wait
    End Function

    ''' <summary>
    ''' Returns False if AppActivate throws, for example when no process with that ID has a window.
    ''' No error is shown to the user.
    ''' </summary>
    Public Function appAktivieren(ID As Integer) As Boolean
        appAktivieren = False
        Try
            AppActivate(ID)
            appAktivieren = True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Creates a task or appointment record for a document, taking address and reference from the
    ''' document's related record, filling defaults and formulas, and saving it. On success, the
    ''' document's IDAufgabeTermin points to the new record, which is returned. keineAktion, a
    ''' missing object definition or a failed update returns Nothing.
    ''' </summary>
    Public Function terminAufgabeZuDokumentEinfügen(ByVal applikation As ClassApplikation, ByVal aktion As ModulArchiv.typAktion, ByVal dokumentZeile As ClassObjektRecord) As ClassObjektRecord
        Dim record As ClassObjektRecord = Nothing
        Dim objDef As ClassObjektDefinition
        Dim objID As String = ""
        Dim recordBezug As ClassObjektRecord

        terminAufgabeZuDokumentEinfügen = Nothing
        Try
            Select Case aktion
                Case ModulArchiv.typAktion.keineAktion
                    Exit Try
                Case ModulArchiv.typAktion.aufgabeAnlegen
                    objID = ModulObjTypConst.IDObjektAufgaben
                Case ModulArchiv.typAktion.terminAnlegen
                    objID = ModulObjTypConst.IDObjektTermine
            End Select
            objDef = applikation.getObjektDefinition(objID)
            If objDef Is Nothing Then Exit Try
            record = newObjektRecord(applikation, objDef, "")
            recordBezug = ModulArchiv.getDokumentBezug(dokumentZeile)
            If recordBezug IsNot Nothing Then record.setValue("IDAdresse", recordBezug.getAdresse)
            bezugBefüllen(record, recordBezug, False)
            record.setStandardwerte(Nothing)
            record.recalcFormeln()
            ' The employee falls back to the current user only when defaults and formulas left
            ' IDMitarbeiter empty.
            If nzStr(record.getValue("IDMitarbeiter")) = "" Then record.setValue("IDMitarbeiter", applikation.actIDMitarbeiter())
            record.setValue("Kurzinfo", dokumentZeile.getValue("Info"))
            record.setValue("Notizen", "Dokument-Erstellungs-Datum: " & CDate(dokumentZeile.getValue("Datum")).ToString)

            If record.update Then
                ' The link is written only after record.update succeeds, so a failed save leaves
                ' the document untouched.
                dokumentZeile.setValue("IDAufgabeTermin", record.actIDInstanz)
                terminAufgabeZuDokumentEinfügen = record
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Locks the given PDF through the native DLL with 128-bit encryption. Printing and low-quality
    ''' printing are allowed, and the other permissions are forbidden, following the flag order
    ''' listed below. Return codes -1 and 1 count as success; any other value gives False.
    ''' </summary>
    Public Function SetLockPDF(ByVal pdfDatei As String, ByVal kennwort As String) As Boolean
        SetLockPDF = False
        Try
            Dim result As Integer = -1
            Dim mp As String = ""
            Dim enc As String = "128"
            result = SetPDFlocked(pdfDatei, kennwort, mp, enc, 1, 0, 0, 0, 0, 0, 0, 1)
            '0 alles verboten
            '1 alles erlaubt

            'print? copy? changing? fill? comment? content? draft? print low?
            If result <> -1 And result <> 1 Then Exit Try
            SetLockPDF = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens the PDF in modify mode with PdfSharp and allows printing in full quality. It forbids
    ''' content extraction, annotations, assembly, form filling and modification, sets the given
    ''' password as owner password and saves over the same file. No user password is set, so the
    ''' file still opens without one.
    ''' </summary>
    Public Function SetLockPDFNew(ByVal pdfDatei As String, ByVal kennwort As String) As Boolean
        SetLockPDFNew = False

        Try
            'Open document and get Security Settings
            Dim doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(pdfDatei, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
            Dim Security As PdfSharp.Pdf.Security.PdfSecuritySettings = doc.SecuritySettings

            'Permitting FullQualityPrint also implicitly permits printing.
            Security.PermitExtractContent = False
            Security.PermitAnnotations = False
            Security.PermitAssembleDocument = False
            Security.PermitExtractContent = False
            Security.PermitFormsFill = False
            Security.PermitFullQualityPrint = True
            Security.PermitModifyDocument = False
            Security.PermitPrint = True

            'It is recommended to set a user password when setting an owner password.
            'This will prohibit opening the document without a password.
            'Since opening an encrypted document with no password is allowed in PDF, 
            'the default user password is an empty string.
            Security.OwnerPassword = kennwort

            ' Save the document...
            doc.Save(pdfDatei)

            SetLockPDFNew = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns Teilausdruck when the global user option System/SucheImmerTeilausdruck is true.
    ''' Otherwise it returns keineSelektion, which includes the passed default of False and a failed
    ''' read.
    ''' </summary>
    Public Function getStandardSelektionsArt(app As ClassApplikation) As ClassBedingung.selektionsArt
        getStandardSelektionsArt = ClassBedingung.selektionsArt.keineSelektion
        Try
            If nzBool(app.getGlobalUserOption("System", "SucheImmerTeilausdruck", ModulDatentypen.dbFeldTyp.typJaNein, False)) Then
                getStandardSelektionsArt = ClassBedingung.selektionsArt.Teilausdruck
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

End Module
