#Region "Imports"
Imports System
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Automation
Imports System.Printing
Imports Microsoft.Win32
Imports WF = System.Windows.Forms
Imports Microsoft.Windows
Imports Microsoft.Windows.Controls
Imports Microsoft.Windows.Controls.Primitives
Imports Microsoft.Windows.Controls.Ribbon
Imports Microsoft.Windows.Controls.Ribbon.Primitives
Imports System.Windows.Markup
Imports mwDataManager


#End Region
Partial Public Class MenuWiz
    Inherits Microsoft.Windows.Controls.Ribbon.RibbonWindow

#Region "Controls"
#End Region

End Class
