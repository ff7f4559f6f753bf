' Keeps a yes/no flag for each form section of an object in the application's local options, gives
' a section's image index, builds left-aligned formatting for form fields and reads the user
' option that selects the new form design. Every routine catches any exception, reports it through
' showError and returns its starting value. getAbschnitt and setAbschnitt build the same group and
' key, so a flag written by one is read back by the other.
Option Compare Text

Imports elteTra.ModulMeldung
Imports dalteVio
Imports elteTra.ModulDatentypen
Imports System.Windows.Controls
Imports System.Windows

Public Module ModulFormular

#Region "Abschnitt"
    ''' <summary>
    ''' The group is "FormSection" plus the object's actIDObjekt and the key is "ID" plus the
    ''' section id; object 12, section 3 gives group "FormSection12", key "ID3". Gives False if the
    ''' lookup throws.
    ''' </summary>
    Public Function getAbschnitt(ByVal applikation As ClassApplikation, ByVal def As elteTra.ClassObjektDefinition, ByVal IDAbschnitt As String) As Boolean
        Dim flag As Boolean = False
        Try
            flag = applikation.getLokalOption("FormSection" & def.actIDObjekt, "ID" & IDAbschnitt, dbFeldTyp.typJaNein, True, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return flag
    End Function

    Public Sub setAbschnitt(ByVal applikation As ClassApplikation, ByVal def As elteTra.ClassObjektDefinition, ByVal IDAbschnitt As String, ByVal flag As Boolean)
        Try
            applikation.setLokalOption("FormSection" & def.actIDObjekt, "ID" & IDAbschnitt, dbFeldTyp.typJaNein, flag)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
#End Region

    Public Function getAbschnittBildIndex(ByVal eigenschaft As elteTra.ClassObjektEigenschaft) As String
        Dim strWert As String = ""
        Try
            strWert = eigenschaft.actBildIndex
            ' A property without its own image index gets a fixed default, so the result is empty
            ' only if reading the property throws.
            If strWert = "" Then
                strWert = "55"
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return strWert
    End Function

    Public Function getFormularFeldFormatierung(ByVal applikationUI As ClassApplikationUI, ByVal def As elteTra.ClassObjektDefinition, ByVal eigenschaft As elteTra.ClassObjektEigenschaft, ByVal schreibschutz As Boolean, ByVal menu As ContextMenu) As ClassTextelementFormatierung
        Dim formatierung As ClassTextelementFormatierung = Nothing
        Try
            formatierung = New ClassTextelementFormatierung(applikationUI, def, eigenschaft)
            ' Only True is copied, so for False the constructor's read-only setting stays as it
            ' was.
            If schreibschutz = True Then
                formatierung.actSchreibschutz = schreibschutz
            End If
            formatierung.actAusrichtung = HorizontalAlignment.Left
            formatierung.actMenu = menu
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        ' Nothing is returned if construction or setup throws.
        Return formatierung
    End Function

    Public Function isNewFormularDesign(applikation As ClassApplikation) As Boolean
        ' Starts as True, so the new design is assumed if reading the option throws.
        Dim flag As Boolean = True
        Try
            flag = applikation.getGlobalUserOption("System", "NeuesFormularDesign", dbFeldTyp.typJaNein, True, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return flag
    End Function

End Module
