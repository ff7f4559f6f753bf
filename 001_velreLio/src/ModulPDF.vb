' Drives Acrobat through its COM classes to open, print and fill the form fields of PDF documents,
' and builds image pages with PdfSharp. openPDFDokument yields the document view that printPdf
' uses, and callers pass such a view to pdfPlatzhalterErsetzen and setFormField. Those two create
' the form automation object without handing it the document, so they bring the document to the
' front first. insertImageIntoPDFDoku relies on bildKomprimierenUndSpeichern to write a temporary
' JPEG and deletes that file after drawing it.
Option Compare Text

Imports dalteVio
Imports System.IO
Imports elteTra
Imports elteTra.ModulDatentypen
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports System.Windows.Media.Imaging
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulString
Imports elteTra.ModulVerzeichnis

Public Module ModulPDF

    ''' <summary>
    ''' Creates the Acrobat document view from its class id and opens the file with an empty title.
    ''' Returns Nothing when opening fails or the COM class cannot be created.
    ''' </summary>
    Public Function openPDFDokument(ByVal datei As String) As Acrobat.CAcroAVDoc
        Dim pdfDoku As Acrobat.AcroAVDoc
        Dim cavDok As Acrobat.CAcroAVDoc = Nothing

        Try
            pdfDoku = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("72498821-3203-101B-B02E-04021C009402"))), Acrobat.AcroAVDoc)
            If Not pdfDoku.Open(datei, "") Then Exit Try

            cavDok = pdfDoku

        Catch ex As Exception
            showError(ex)
        End Try

        Return cavDok
    End Function

    ''' <summary>
    ''' Tests the installation by creating the Acrobat application object: success gives True and
    ''' any exception gives False without a message. Acrobat process ids are recorded before the
    ''' creation, and afterwards each Acrobat process with an unrecorded id is killed. A process
    ''' started only for this check is therefore closed again, while ones that were already running
    ''' keep running.
    ''' </summary>
    Public Function isAcrobatInstalled() As Boolean
        Dim avApp As Acrobat.AcroApp
        Dim processCollectionAcrobat As New Collection
        Dim ergebnis As Boolean = False

        Try
            For Each proc As Process In Process.GetProcessesByName("Acrobat")
                ' Ids are converted to strings because Collection keys must be strings; Contains
                ' below looks them up the same way.
                processCollectionAcrobat.Add(proc, nzStr(proc.Id))
            Next

            avApp = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("85DE1C45-2C66-101B-B02E-04021C009402"))), Acrobat.AcroApp)
            For Each proc As Process In Process.GetProcessesByName("Acrobat")
                If Not processCollectionAcrobat.Contains(nzStr(proc.Id)) Then proc.Kill()
            Next

            ergebnis = True

        Catch ex As System.Runtime.InteropServices.COMException
        Catch ex As AccessViolationException
        Catch ex As Exception
        End Try

        Return ergebnis
    End Function

    Public Function pdfPlatzhalterErsetzen(ByVal platzhalterObj As ClassPlatzhalterErsetzen, ByVal zeileOrg As ClassObjektRecord, ByVal zeileAlternative As ClassObjektRecord, ByVal pdfDoku As Acrobat.CAcroAVDoc) As Boolean
        Dim ergebnis As Boolean = False

        Try
            Dim formApp As AFORMAUTLib.AFormApp
            Dim field As AFORMAUTLib.Field

            pdfDoku.BringToFront()

            formApp = Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("7CD069A1-50AA-11D1-B8F0-00A0C9259304")))
            For Each field In formApp.Fields
                ' Only editable text fields whose default value contains an opening brace are
                ' treated as templates. The result goes into Value while DefaultValue keeps the
                ' placeholder, so the same form can be filled again.
                If (Not field.IsReadOnly) And field.Type = "text" Then

                    Dim platzhalterOrg As String = Trim(field.DefaultValue)
                    If InStr(platzhalterOrg, "{") > 0 Then
                        Dim ersetzterText As String = ""
                        ' A failed replacement leaves the loop and returns False; fields filled
                        ' earlier keep their new values.
                        If Not platzhalterObj.platzhalterErsetzenText(platzhalterOrg, ersetzterText, zeileOrg, zeileAlternative) Then Exit Try
                        field.Value = ersetzterText
                    End If

                End If
            Next

            ergebnis = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return ergebnis
    End Function

    Public Function printPdf(ByVal datei As String) As Boolean
        Dim ergebnis As Boolean = False
        Dim pdfDoku As Acrobat.CAcroAVDoc

        Try
            pdfDoku = openPDFDokument(datei)
            If pdfDoku Is Nothing Then Exit Try

            pdfDoku.BringToFront()
            pdfDoku.PrintPagesSilent(0, -1, 0, 0, 1)

            pdfDoku.Close(0)
            pdfDoku = Nothing
            ergebnis = True

        Catch ex As Exception
            showError(ex)
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Adds a field of the given name and type with the given rectangle, then sets its alignment
    ''' and text size. Returns Nothing if any step throws, even when the field itself was already
    ''' added.
    ''' </summary>
    Public Function setFormField(ByVal pdfDoku As Acrobat.CAcroAVDoc, ByVal feldName As String, ByVal feldtyp As String, ByVal ausrichtung As String, ByVal textGröße As Short, ByVal links As Integer, ByVal oben As Integer, ByVal rechts As Integer, ByVal unten As Integer) As AFORMAUTLib.Field
        Dim formApp As AFORMAUTLib.AFormApp
        Dim field As AFORMAUTLib.Field = Nothing

        Try
            pdfDoku.BringToFront()
            formApp = Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("7CD069A1-50AA-11D1-B8F0-00A0C9259304")))
            field = formApp.Fields.Add(feldName, feldtyp, 0, links, oben, rechts, unten)
            field.Alignment = ausrichtung
            field.TextSize = textGröße

        Catch ex As Exception
            showError(ex)
        End Try

        Return field
    End Function

    Public Function getPDFKennwort(ByVal applikation As ClassApplikation) As String
        Dim ergebnis As String = ""

        Try
            ' The option is read as text from the System section; an exception is shown and leaves
            ' the result empty.
            ergebnis = nzStr(applikation.getGlobalDbOption("System", "PDFPassword", dbFeldTyp.typText, "-1"))
        Catch ex As Exception
            showError(ex)
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Appends one new page and stretches the compressed image over its full width and height, so
    ''' the image's aspect ratio is not kept. The temporary JPEG is deleted only after the image and
    ''' graphics objects are disposed.
    ''' </summary>
    Public Sub insertImageIntoPDFDoku(ByVal pdfDoku As PdfDocument, ByVal bmp As System.Drawing.Image)

        Try
            Dim datei As String = bildKomprimierenUndSpeichern(bmp)

            Dim pdfPage As PdfPage = New PdfPage()
            pdfDoku.Pages.Add(pdfPage)

            Dim xgr As XGraphics = XGraphics.FromPdfPage(pdfPage)
            Dim img As XImage = XImage.FromFile(datei)

            xgr.DrawImage(img, 0, 0, pdfPage.Width, pdfPage.Height)

            img.Dispose()
            xgr.Dispose()
            File.Delete(datei)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the path of a new JPEG in a ScansKomprimiert folder under the system temp folder, or
    ''' Nothing on error. The file name is a new GUID, so repeated calls do not overwrite each
    ''' other. The image is first written as BMP into memory because the WPF encoder takes a
    ''' BitmapFrame decoded from a stream.
    ''' </summary>
    Public Function bildKomprimierenUndSpeichern(ByVal img As System.Drawing.Image) As String
        Dim datei As String = Nothing

        Try
            Dim tempOrdner As String = getTempOrdnerSystem() & "\ScansKomprimiert"
            If Not existOrdner(tempOrdner) Then
                createOrdner(tempOrdner, True)
            End If

            Dim zielDatei As String = tempOrdner & "\" & newGUID() & ".jpg"
            Dim komprimierungsRate As Integer = nzInt(actOptionsAllgemein.getOption("Scanning", "KomprimierungsRate", dbFeldTyp.typGanzeZahl, 50))

            Dim ms As New MemoryStream()
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
            ms.Flush()
            ms.Position = 0
            Using imgFile As New FileStream(zielDatei, FileMode.Create)

                ' Quality is the inverse of the configured compression rate: the default 50 gives
                ' quality 50, a rate of 80 gives 20 and a rate of 0 gives 100.
                Dim enc As New JpegBitmapEncoder With {
                    .QualityLevel = 100 - komprimierungsRate
                }
                enc.Frames.Add(BitmapFrame.Create(ms))
                enc.Save(imgFile)
                imgFile.Flush()
                imgFile.Close()
            End Using
            datei = zielDatei

        Catch ex As Exception
            showError(ex)
        End Try

        Return datei
    End Function

End Module
