Option Strict On
Option Explicit On


'''<summary>
'''TimeSpanPicker
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
Partial Public Class TimeSpanPicker
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''tspicker Name Field
    '''</summary>
    Friend WithEvents tspicker As MenuWiz.TimeSpanPicker
    
    '''<summary>
    '''tbday Name Field
    '''</summary>
    Friend WithEvents tbday As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblday Name Field
    '''</summary>
    Friend WithEvents lblday As System.Windows.Controls.Label
    
    '''<summary>
    '''tbhour Name Field
    '''</summary>
    Friend WithEvents tbhour As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblhour Name Field
    '''</summary>
    Friend WithEvents lblhour As System.Windows.Controls.Label
    
    '''<summary>
    '''tbminute Name Field
    '''</summary>
    Friend WithEvents tbminute As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblminute Name Field
    '''</summary>
    Friend WithEvents lblminute As System.Windows.Controls.Label
    
    '''<summary>
    '''tbsecond Name Field
    '''</summary>
    Friend WithEvents tbsecond As System.Windows.Controls.TextBox
    
    '''<summary>
    '''lblsecond Name Field
    '''</summary>
    Friend WithEvents lblsecond As System.Windows.Controls.Label
    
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
        Dim resourceLocater As System.Uri = New System.Uri("/MenuWiz;component/mw%20usercontrols/tspicker.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.tspicker = CType(target,MenuWiz.TimeSpanPicker)
            Return
        End If
        If (connectionId = 2) Then
            Me.tbday = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.lblday = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 4) Then
            Me.tbhour = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.lblhour = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 6) Then
            Me.tbminute = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.lblminute = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 8) Then
            Me.tbsecond = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.lblsecond = CType(target,System.Windows.Controls.Label)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
