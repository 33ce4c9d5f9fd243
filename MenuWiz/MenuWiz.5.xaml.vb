Imports cyretia
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Windows

Partial Public Class MenuWiz
    Inherits System.Windows.Controls.Ribbon.RibbonWindow

    REM "menuMaint"

    REM "shoppingListMaint"
End Class
