' Puts a content control into the "Expanded" visual state when its rendered width is at least 60,
' and otherwise into the "Icon" state, with or without transitions.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives


Public NotInheritable Class VisualStateChangeHelper

    Public Shared Sub UpdateVisualState(dockpanel As ContentControl, useTransitions As Boolean)
        If dockpanel.ActualWidth >= 60 Then
            VisualStateManager.GoToState(dockpanel, "Expanded", useTransitions)
        Else
            VisualStateManager.GoToState(dockpanel, "Icon", useTransitions)
        End If
    End Sub
End Class
