'''<summary>
'''AboutThisAddin
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class AboutThisAddin
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''window Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents window As LorroRix.AboutThisAddin
    
    '''<summary>
    '''btnUninstall Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents btnUninstall As System.Windows.Controls.Button
    
    '''<summary>
    '''lblHead Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents lblHead As System.Windows.Controls.Label
    
    '''<summary>
    '''lblVersionLabel Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents lblVersionLabel As System.Windows.Documents.Run
    
    '''<summary>
    '''lblVersionContent Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents lblVersionContent As System.Windows.Documents.Run
    
    '''<summary>
    '''rFor Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents rFor As System.Windows.Documents.Run
    
    '''<summary>
    '''tbDotNetVersion Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents tbDotNetVersion As System.Windows.Documents.Run
    
    '''<summary>
    '''cbRestoreQuestionPrompt Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbRestoreQuestionPrompt As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbAutoSaveSent Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbAutoSaveSent As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''radSaveToCase Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents radSaveToCase As System.Windows.Controls.RadioButton
    
    '''<summary>
    '''radSaveAttToCase Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents radSaveAttToCase As System.Windows.Controls.RadioButton
    
    '''<summary>
    '''radSaveWithOptions Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents radSaveWithOptions As System.Windows.Controls.RadioButton
    
    '''<summary>
    '''cbSaveUnassigned Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbSaveUnassigned As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbIgnoreImages Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbIgnoreImages As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbIgnoreImagesAtt Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbIgnoreImagesAtt As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''lblSize Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents lblSize As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtMinPixelsWidth Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents txtMinPixelsWidth As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblSize2 Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents lblSize2 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtMinPixelsHeight Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents txtMinPixelsHeight As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblSize3 Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents lblSize3 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''cbIgnoreEmbedded Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbIgnoreEmbedded As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''tbCaseInformationOptions Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents tbCaseInformationOptions As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''cbCaseCode Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbCaseCode As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbClientname Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbClientname As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbCaseDescription Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbCaseDescription As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbApplyCaseInformationChanges Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbApplyCaseInformationChanges As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbStripEmailChain Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbStripEmailChain As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbIgnoreLocalAddresses Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbIgnoreLocalAddresses As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbConvertToPDF Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbConvertToPDF As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbIncludeTrackChanges Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbIncludeTrackChanges As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbUseEmailDateForAttachments Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbUseEmailDateForAttachments As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbIgnoreAllAddresses Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbIgnoreAllAddresses As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbNavigateToDiary Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbNavigateToDiary As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbGroupEmailsToAction Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbGroupEmailsToAction As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbUseDraftMaintenance Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbUseDraftMaintenance As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbWarnPotentiallyMissing Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbWarnPotentiallyMissing As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbDeferSave Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbDeferSave As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbUncompleteActionsWithFollowon Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbUncompleteActionsWithFollowon As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbSetSubjectLine Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbSetSubjectLine As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''cbAppendSubjectLine Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents cbAppendSubjectLine As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''tbPrefix Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents tbPrefix As System.Windows.Controls.TextBox
    
    '''<summary>
    '''tbSubject Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents tbSubject As System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnOk Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents btnOk As System.Windows.Controls.Button
    
    '''<summary>
    '''btnCancel Name field
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents btnCancel As System.Windows.Controls.Button
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/LorroRix;component/aboutthisaddin.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\Dialog_AboutThisAddin.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.window = CType(target,LorroRix.AboutThisAddin)
            Return
        End If
        If (connectionId = 2) Then
            Me.btnUninstall = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 3) Then
            Me.lblHead = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 4) Then
            Me.lblVersionLabel = CType(target,System.Windows.Documents.Run)
            Return
        End If
        If (connectionId = 5) Then
            Me.lblVersionContent = CType(target,System.Windows.Documents.Run)
            Return
        End If
        If (connectionId = 6) Then
            Me.rFor = CType(target,System.Windows.Documents.Run)
            Return
        End If
        If (connectionId = 7) Then
            Me.tbDotNetVersion = CType(target,System.Windows.Documents.Run)
            Return
        End If
        If (connectionId = 8) Then
            Me.cbRestoreQuestionPrompt = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.cbAutoSaveSent = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 10) Then
            Me.radSaveToCase = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 11) Then
            Me.radSaveAttToCase = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 12) Then
            Me.radSaveWithOptions = CType(target,System.Windows.Controls.RadioButton)
            Return
        End If
        If (connectionId = 13) Then
            Me.cbSaveUnassigned = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.cbIgnoreImages = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.cbIgnoreImagesAtt = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.lblSize = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 17) Then
            Me.txtMinPixelsWidth = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 18) Then
            Me.lblSize2 = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 19) Then
            Me.txtMinPixelsHeight = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 20) Then
            Me.lblSize3 = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 21) Then
            Me.cbIgnoreEmbedded = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 22) Then
            Me.tbCaseInformationOptions = CType(target,System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 23) Then
            Me.cbCaseCode = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 24) Then
            Me.cbClientname = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 25) Then
            Me.cbCaseDescription = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 26) Then
            Me.cbApplyCaseInformationChanges = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 27) Then
            Me.cbStripEmailChain = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 28) Then
            Me.cbIgnoreLocalAddresses = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 29) Then
            Me.cbConvertToPDF = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 30) Then
            Me.cbIncludeTrackChanges = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 31) Then
            Me.cbUseEmailDateForAttachments = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 32) Then
            Me.cbIgnoreAllAddresses = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 33) Then
            Me.cbNavigateToDiary = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 34) Then
            Me.cbGroupEmailsToAction = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 35) Then
            Me.cbUseDraftMaintenance = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 36) Then
            Me.cbWarnPotentiallyMissing = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 37) Then
            Me.cbDeferSave = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 38) Then
            Me.cbUncompleteActionsWithFollowon = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 39) Then
            Me.cbSetSubjectLine = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 40) Then
            Me.cbAppendSubjectLine = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 41) Then
            Me.tbPrefix = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 42) Then
            Me.tbSubject = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 43) Then
            Me.btnOk = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 44) Then
            Me.btnCancel = CType(target,System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
