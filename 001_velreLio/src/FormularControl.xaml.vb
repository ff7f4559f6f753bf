' Opens a window that hosts any given FrameworkElement, optionally inside a scroll viewer, with
' save, help, print and cancel buttons. The constructor recognizes the hosted control by its exact
' type and keeps one typed reference. updateWorkbase passes the first set reference to a
' ClassWorkbase. The workbase's changed event drives the button state, and its recordChanged event
' sets actChanged. Closing runs saveRecord and keeps the window open when that returns False. Text
' comparison makes string tests here case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows
Imports elteTra.ModulObjTypConst

Imports dalteVio.ModulWindow
Imports dalteVio.ModulControl

Imports elteTra.ModulMeldung
Imports System.Windows.Controls

Public Class FormularControl
   Private actApplikationUI As ClassApplikationUI
   Private actHelpTheme As String
   ''' <summary>
   ''' WithEvents lets focus on the hosted control, or on any element inside it, refresh the
   ''' workbase.
   ''' </summary>
   Private WithEvents actCtl As FrameworkElement
   Private actRegEintrag As String
   Private actScrollViewer As ScrollViewer = Nothing
   ''' <summary>
   ''' At most one of these four references is set, chosen in the constructor by exact type.
   ''' </summary>
   Private actTabelleDb As ClassTabelleDb = Nothing
   Private actStatistik As ClassStatistik = Nothing
   Private actFormularListe As ClassFormularListe = Nothing
   Private actFormular As ClassFormular = Nothing
   Private actProtokollInfo As String = ""
   ''' <summary>
   ''' Lets the save button be hidden entirely, whatever control is hosted.
   ''' </summary>
   Private actInklSpeichern As Boolean = True

   Private WithEvents actWorkbase As New ClassWorkbase
   ''' <summary>
   ''' Set on any record change reported by the workbase and never cleared in this class, so callers
   ''' can read it after the window closes.
   ''' </summary>
   Public actChanged As Boolean = False

   Public Sub New(ByVal regEintrag As String, ByVal applikationUI As ClassApplikationUI, ByVal hilfeThema As String, ByVal ctl As FrameworkElement,
                  ByVal bildIndex As String, ByVal inclScrollViewer As Boolean, ByVal winTitle As String,
                  Optional inklSpeichern As Boolean = True, Optional protokollInfo As String = "")
      Try
         InitializeComponent()

         ' The same registry entry is passed again from the Closed handler, with False as the
         ' second argument.
         checkWindowSize(Me, regEintrag, True, True, 0)

         Me.Title = winTitle

         actApplikationUI = applikationUI
         actHelpTheme = hilfeThema
         actCtl = ctl

         actRegEintrag = regEintrag

         actProtokollInfo = protokollInfo
         actInklSpeichern = inklSpeichern

         If bildIndex <> "" Then
            Me.Icon = getWindowIcon(bildIndex)
         End If

         ' Help needs actApplikationUI to find the help file, so it is disabled without one.
         btnHilfe.IsEnabled = applikationUI IsNot Nothing

         If inclScrollViewer = True Then
            actScrollViewer = New ClassScrollViewer
            actScrollViewer.Content = ctl
            actGrid.Children.Add(actScrollViewer)
         Else
            actGrid.Children.Add(ctl)
         End If

         ' Is compares the exact runtime type, so a derived class matches no branch and is treated
         ' as a plain control. The assignments rely on implicit narrowing from FrameworkElement.
         If ctl.GetType Is GetType(ClassTabelleDb) Then
            actTabelleDb = ctl
         ElseIf ctl.GetType Is GetType(ClassStatistik) Then
            actStatistik = ctl
         ElseIf ctl.GetType Is GetType(ClassFormularListe) Then
            actFormularListe = ctl
         ElseIf ctl.GetType Is GetType(ClassFormular) Then
            actFormular = ctl
         End If
         ' Feeds the workbase now instead of waiting for the first focus event.
         Call updateWorkbase()

      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub enableMenu()
      Try
         ' The button is shown only for a form list, a table or a form. Statistics and other
         ' controls never show it, nor does any control when saving is excluded.
         btnSpeichern.Visibility = getVisibility(actInklSpeichern AndAlso (actFormularListe IsNot Nothing Or actTabelleDb IsNot Nothing Or actFormular IsNot Nothing))

         ' A missing current record disables the button, and so does a record that is not in edit
         ' status.
         btnSpeichern.IsEnabled = actWorkbase.actRecord IsNot Nothing AndAlso actWorkbase.actRecord.getEditStatus = typEditStatus.edit
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub FormularControl_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
      Try
         ' If saveRecord returns False, the window stays open. If it throws, Cancel keeps its
         ' default and the window closes.
         e.Cancel = Not saveRecord(actApplikationUI, actWorkbase.actRecord, True, actProtokollInfo)
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub FormularControl_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
      Try
         checkWindowSize(Me, actRegEintrag, False, True, 0)
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub btnSpeichern_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSpeichern.Click
      Try
         ' The result is ignored here, and the window stays open either way.
         Call saveRecord(actApplikationUI, actWorkbase.actRecord, False, actProtokollInfo)
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub btnHilfe_Click() Handles btnHilfe.Click
      Try
         openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, actHelpTheme)
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
      Try
         Me.Close()
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub btnDrucken_Click() Handles btnDrucken.Click
      Try
         ' Tables and statistics use their own printing. Anything else is printed as the hosted
         ' element, which is the scroll viewer's content when wrapped.
         If actTabelleDb IsNot Nothing Then
            actTabelleDb.menuDrucken()
         ElseIf actStatistik IsNot Nothing Then
            actStatistik.drucken(Nothing)
         Else
            dokumentDrucken(If(actScrollViewer Is Nothing, actCtl, CType(actScrollViewer.Content, FrameworkElement)))
         End If
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub actWorkbase_changed() Handles actWorkbase.changed
      Try
         enableMenu()
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub actCtl_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles actCtl.GotFocus
      Try
         Call updateWorkbase()
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub updateWorkbase()
      Try
         ' Same precedence as in the constructor. Without a typed control, the workbase gets the
         ' application UI or, failing that, the parameterless update.
         If actTabelleDb IsNot Nothing Then
            actWorkbase.update(actTabelleDb)
         ElseIf actFormularListe IsNot Nothing Then
            actWorkbase.update(actFormularListe)
         ElseIf actFormular IsNot Nothing Then
            actWorkbase.update(actFormular)
         Else
            If actApplikationUI IsNot Nothing Then
               actWorkbase.update(actApplikationUI)
            Else
               actWorkbase.update()
            End If
         End If
      Catch ex As Exception
         showError(ex, 0, "")
      End Try
   End Sub

   Private Sub actWorkbase_recordChanged() Handles actWorkbase.recordChanged
      actChanged = True
   End Sub

End Class
