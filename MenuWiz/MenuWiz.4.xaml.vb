Imports System.IO.Path
Imports System.Data.SqlClient
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports Ionic.Zip

Partial Public Class MenuWiz
    Inherits System.Windows.Controls.Ribbon.RibbonWindow

End Class
