' Builds a themed ribbon for the application. The constructor applies the Office2007Black theme
' and, unless suppressed, creates an application menu with a key tip, an icon and a screen tip. It
' then sets title bar visibility and puts the quick access toolbar above the ribbon.
' addAppMenuSeparator appends separators to that menu.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports ActiproSoftware.Windows.Themes
Imports System.Windows.Controls

Public Class ClassRibbon
    Inherits ActiproSoftware.Windows.Controls.Ribbon.Ribbon


    Public Sub New(ByVal bildIndex As String, _
                   Optional ByVal keyTipAccessText As String = "", _
                   Optional ByVal ohneApplikationsMenü As Boolean = False, _
                   Optional ByVal titelLeisteSichtbar As Boolean = True)

        Try

            ThemeManager.SetTheme(Me, "Office2007Black")

            If Not ohneApplikationsMenü Then
                Me.ApplicationMenu = New ActiproSoftware.Windows.Controls.Ribbon.Controls.ApplicationMenu()
                Me.UseScenicLayout = False
                Me.ApplicationMenu.KeyTipAccessText = keyTipAccessText
                ' An empty bildIndex keeps the default application button image.
                If bildIndex <> "" Then Me.ApplicationButtonImageSource = ModulIcons.getIcon(bildIndex)
                Me.ApplicationButtonScreenTipHeader = "Applikationsmenü"
                Me.IsApplicationButtonVisible = True
            End If

            Me.IsTitleBarAreaVisible = titelLeisteSichtbar
            Me.QuickAccessToolBarLocation = ActiproSoftware.Windows.Controls.Ribbon.QuickAccessToolBarLocation.Above

        Catch ex As Exception
            elteTra.showError(ex) 'Fehler-Message

        End Try

    End Sub

    ''' <summary>
    ''' Relies on the application menu created by the constructor; any exception while adding is
    ''' reported through showError.
    ''' </summary>
    Public Sub addAppMenuSeparator()
        Try

            Me.ApplicationMenu.Items.Add(New Separator)

        Catch ex As Exception
            elteTra.showError(ex) 'Fehler-Message

        End Try

    End Sub

End Class
