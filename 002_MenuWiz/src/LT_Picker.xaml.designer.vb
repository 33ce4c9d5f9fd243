Option Strict On
Option Explicit On


'''<summary>
'''LongtermPicker
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
Partial Public Class LongtermPicker
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''ltpicker Name Field
    '''</summary>
    Friend WithEvents ltpicker As MenuWiz.LongtermPicker
    
    '''<summary>
    '''tbmonth Name Field
    '''</summary>
    Friend WithEvents tbmonth As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblmonth Name Field
    '''</summary>
    Friend WithEvents lblmonth As System.Windows.Controls.Label
    
    '''<summary>
    '''tbweek Name Field
    '''</summary>
    Friend WithEvents tbweek As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblweek Name Field
    '''</summary>
    Friend WithEvents lblweek As System.Windows.Controls.Label
    
    '''<summary>
    '''tbday Name Field
    '''</summary>
    Friend WithEvents tbday As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblday Name Field
    '''</summary>
    Friend WithEvents lblday As System.Windows.Controls.Label
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/MenuWiz;component/mw%20usercontrols/ltpicker.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.ltpicker = CType(target,MenuWiz.LongtermPicker)
            Return
        End If
        If (connectionId = 2) Then
            Me.tbmonth = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.lblmonth = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 4) Then
            Me.tbweek = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.lblweek = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 6) Then
            Me.tbday = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.lblday = CType(target,System.Windows.Controls.Label)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
