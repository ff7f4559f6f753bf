' One entry of the placeholder tree, either a folder or a leaf for a single placeholder. The first
' constructor builds a leaf, or an expandable Objekt entry when a sub-definition is given, with a
' header of three labels. The second constructor builds plain folders. Children are created only
' on first expansion: the entry has ModulPlatzhalterEintrag insert them according to actTyp,
' actDef and actPlatzhalter, and the latter becomes the dotted prefix of the children's
' placeholders.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Office.Interop

Imports elteTra
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypen
Imports elteTra.ClassObjektDefinition

Public Class ClassPlatzhalterEintrag
    Inherits ClassTreeViewItem

    ''' <summary>
    ''' Decides which insert routine fills the entry on expansion and whether the focus handlers
    ''' recolour the labels.
    ''' </summary>
    Enum eintragTyp

        ObjektDefinition = 1
        DbOptionOrdner = 2
        Platzhalter = 3
        Objekt = 4

    End Enum

    ' Connection
    Public actApplikationUI As ClassApplikationUI

    Public actTyp As eintragTyp
    Public actDef As ClassObjektDefinition
    ''' <summary>
    ''' Full placeholder text for a leaf, or the prefix handed to the children of a folder; when
    ''' empty, children keep their bare names.
    ''' </summary>
    Public actPlatzhalter As String

    Private actLblBezeichnung As ClassLabel
    Private actLblDatentyp As ClassLabel
    Private actLblPlatzhalter As ClassLabel

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal bezeichnung As String,
                   ByVal datentyp As dbFeldTyp, Optional ByVal platzhalter As String = "", Optional ByVal subDef As ClassObjektDefinition = Nothing)
        ' The image index and the expandable flag both depend on whether subDef is given, so
        ' relation entries can be opened like folders.
        MyBase.New(applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleText), bezeichnung, ModulPlatzhalterEintrag.getBildIndex(Not subDef Is Nothing), Not subDef Is Nothing)

        Dim actStack As New StackPanel
        Dim actTextStyle As ClassTextStyle
        Dim actDatentypString As String

        ' An empty placeholder falls back to the display name, e.g. bezeichnung "Name" yields the
        ' label text "{Name}".
        If platzhalter = "" Then
            platzhalter = bezeichnung
        End If

        Me.actApplikationUI = applikationUI
        Me.actDef = subDef
        Me.actPlatzhalter = platzhalter

        If subDef Is Nothing Then
            Me.actTyp = eintragTyp.Platzhalter
        Else
            Me.actTyp = eintragTyp.Objekt
        End If

        actTextStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleFeldBezeichnung)

        actStack.Orientation = Orientation.Horizontal

        Me.actLblBezeichnung = New ClassLabel(bezeichnung, HorizontalAlignment.Left, actTextStyle, Nothing)
        Me.actLblBezeichnung.Width = 200
        actStack.Children.Add(Me.actLblBezeichnung)

        actDatentypString = ModulDatentypen.getTypName(datentyp)
        Me.actLblDatentyp = New ClassLabel(actDatentypString, HorizontalAlignment.Left, actTextStyle, Nothing)
        Me.actLblDatentyp.Width = 100
        Me.actLblDatentyp.Foreground = Brushes.DarkGray
        actStack.Children.Add(Me.actLblDatentyp)

        ' The placeholder is shown in braces; a name "Name" under the prefix "Kunde" from
        ' getPlatzhalter reads "{Kunde.Name}".
        actDatentypString = "{" + platzhalter + "}"
        Me.actLblPlatzhalter = New ClassLabel(actDatentypString, HorizontalAlignment.Left, actTextStyle, Nothing)
        Me.actLblPlatzhalter.Foreground = Brushes.DarkRed
        actStack.Children.Add(Me.actLblPlatzhalter)


        Me.header = actStack


    End Sub

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal typ As eintragTyp, ByVal def As ClassObjektDefinition, ByVal platzhalterVorsatz As String, ByVal bezeichnung As String)
        ' Folder entries get no label header, and only Platzhalter entries are created
        ' non-expandable.
        MyBase.New(applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleTextHervorgehoben), bezeichnung, "55", typ <> eintragTyp.Platzhalter)

        Me.actTyp = typ

        Me.actApplikationUI = applikationUI
        Me.actDef = def
        Me.actPlatzhalter = platzhalterVorsatz

    End Sub

    Private Sub actKnoten_Expanded() Handles Me.Expanded
        Try

            ' Children are built once; an entry that already has items is not refilled on later
            ' expansions.
            If Me.itemsCount > 0 Then
                Exit Sub
            End If
            ' Platzhalter entries have no case here and stay empty.
            Select Case Me.actTyp
                Case eintragTyp.DbOptionOrdner
                    insertPlatzhalterDb(Me)
                Case eintragTyp.ObjektDefinition,
                    eintragTyp.Objekt
                    insertPlatzhalterDef(Me)
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassPlatzhalter_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.GotKeyboardFocus
        Try
            ' Only entries from the first constructor have these labels, and that constructor
            ' always sets Platzhalter or Objekt, hence the type check. The OriginalSource test
            ' ignores focus that reaches a child item.
            If e.OriginalSource Is Me And Me.IsSelected And (Me.actTyp = eintragTyp.Platzhalter Or Me.actTyp = eintragTyp.Objekt) Then
                Me.actLblBezeichnung.Foreground = SystemColors.HighlightTextBrush
                Me.actLblDatentyp.Foreground = SystemColors.HighlightTextBrush
                Me.actLblPlatzhalter.Foreground = SystemColors.HighlightTextBrush
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassPlatzhalter_LostKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostKeyboardFocus
        Try
            If e.OriginalSource Is Me And Me.IsSelected And (Me.actTyp = eintragTyp.Platzhalter Or Me.actTyp = eintragTyp.Objekt) Then
                ' Restores the colours set in the first constructor.
                Me.actLblBezeichnung.Foreground = Me.textForeground
                Me.actLblDatentyp.Foreground = Brushes.DarkGray
                Me.actLblPlatzhalter.Foreground = Brushes.DarkRed
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
