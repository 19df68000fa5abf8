<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class simonMacroManager
    Inherits SimonControlBase
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''userControl Control.
    '''</summary>
    Friend WithEvents userControl As Global.SimonVis.simonMacroManager
    
    '''<summary>
    '''lbName Control.
    '''</summary>
    Friend WithEvents lbName As System.Windows.Controls.Label
    
    '''<summary>
    '''gdMacManMain Control.
    '''</summary>
    Friend WithEvents gdMacManMain As System.Windows.Controls.Grid
    
    '''<summary>
    '''btSpeichern Control.
    '''</summary>
    Friend WithEvents btSpeichern As System.Windows.Controls.Button
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "6.0.6.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/SiMon_ViewerLibrary;component/controls/simonmacromanager.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\Custom_Controls\simonMacroManager.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "6.0.6.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.userControl = CType(target,Global.SimonVis.simonMacroManager)
            Return
        End If
        If (connectionId = 2) Then
            Me.lbName = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 3) Then
            Me.gdMacManMain = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 4) Then
            Me.btSpeichern = CType(target,System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
