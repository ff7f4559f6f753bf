<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FormularLizenz
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    Friend WithEvents radioDemo As System.Windows.Controls.RadioButton
    
    Friend WithEvents borderDemo As System.Windows.Controls.Border
    
    Friend WithEvents comboboxProdukt As System.Windows.Controls.ComboBox
    
    Friend WithEvents txtDemoMailadresse As System.Windows.Controls.TextBox
    
    Friend WithEvents optionOnlineDemo As System.Windows.Controls.RadioButton
    
    Friend WithEvents lblHinweisDemoDaten As System.Windows.Documents.Run
    
    Friend WithEvents optionOfflineDemo As System.Windows.Controls.RadioButton
    
    Friend WithEvents radioOriginal As System.Windows.Controls.RadioButton
    
    Friend WithEvents borderOriginal As System.Windows.Controls.Border
    
    Friend WithEvents txtLizenzdatei As System.Windows.Controls.TextBox
    
    Friend WithEvents btnLizenzdatei As dalteVio.aBButton
    
    Friend WithEvents lblKundennummer As System.Windows.Controls.Label
    
    Friend WithEvents txtKundennummer As System.Windows.Controls.TextBox
    
    Friend WithEvents lblSeriennummer As System.Windows.Controls.Label
    
    Friend WithEvents txtSeriennummer As System.Windows.Controls.TextBox
    
    Friend WithEvents checkBoxContract As System.Windows.Controls.CheckBox
    
    Friend WithEvents linkAGBs As System.Windows.Documents.Hyperlink
    
    Friend WithEvents btnHelp As dalteVio.aBButton
    
    Friend WithEvents btnCancel As dalteVio.aBButton
    
    Friend WithEvents btnNext As dalteVio.aBButton
    
    Friend WithEvents actStatusLabel As System.Windows.Controls.Label
    
    Friend WithEvents actProgressBar As System.Windows.Controls.ProgressBar
    
    Private _contentLoaded As Boolean
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/miviRex;component/formularlizenz.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.radioDemo = CType(target, System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 2) Then
            Me.borderDemo = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 3) Then
            Me.comboboxProdukt = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.txtDemoMailadresse = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.optionOnlineDemo = CType(target, System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 6) Then
            Me.lblHinweisDemoDaten = CType(target, System.Windows.Documents.Run)
            Return
        End If
        If (connectionId = 7) Then
            Me.optionOfflineDemo = CType(target, System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 8) Then
            Me.radioOriginal = CType(target, System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 9) Then
            Me.borderOriginal = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 10) Then
            Me.txtLizenzdatei = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.btnLizenzdatei = CType(target, dalteVio.aBButton)
            Return
        End If
        If (connectionId = 12) Then
            Me.lblKundennummer = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 13) Then
            Me.txtKundennummer = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.lblSeriennummer = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 15) Then
            Me.txtSeriennummer = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.checkBoxContract = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 17) Then
            Me.linkAGBs = CType(target, System.Windows.Documents.Hyperlink)
            Return
        End If
        If (connectionId = 18) Then
            Me.btnHelp = CType(target, dalteVio.aBButton)
            Return
        End If
        If (connectionId = 19) Then
            Me.btnCancel = CType(target, dalteVio.aBButton)
            Return
        End If
        If (connectionId = 20) Then
            Me.btnNext = CType(target, dalteVio.aBButton)
            Return
        End If
        If (connectionId = 21) Then
            Me.actStatusLabel = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 22) Then
            Me.actProgressBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
