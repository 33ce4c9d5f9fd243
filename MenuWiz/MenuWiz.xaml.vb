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
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Controls.Ribbon.Primitives
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.IO.Path
Imports System.Data.SqlClient
Imports Ionic.Zip
Imports cyretia


#End Region
Partial Public Class MenuWiz
    Inherits System.Windows.Controls.Ribbon.RibbonWindow

#Region "Controls"
#End Region

End Class
