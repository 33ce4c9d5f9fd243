Imports cyreTia

Module GlobalCode

    ''' <summary>
    ''' Opens cooking instructions for the meal of the open menu's selected row, as the meal row's
    ''' "cmethods" item does: new ones when the meal has none yet. A recipe row stands for the meal
    ''' above it.
    ''' </summary>
    Public Sub DisplayCookingInstructions()
        Dim idx As Integer = -1
        If GlobalData.currentfunctionname = "menu" Then idx = GlobalData.mw.menulb.SelectedIndex
        While idx > 0 AndAlso GlobalData.mb.bm.MenuViewlist(idx).listlevel = mwMenus.levelno.lvlrecipe
            idx -= 1
        End While
        If idx = -1 OrElse GlobalData.mb.bm.MenuViewlist(idx).listlevel <> mwMenus.levelno.lvlmeal Then
            GlobalData.mw.messages.Text = "Please open a menu and select a meal for the cooking instructions"
            Beep()
            Exit Sub
        End If

        Dim mv As MenuView = GlobalData.mb.bm.MenuViewlist(idx)
        GlobalData.mmdlg = New MtnCookIns(mv.itemid, mv.itemname, GlobalData.mb.bm.numberofpeople, GlobalData.mb.FindItemDate(idx))
        With GlobalData.mmdlg
            .Owner = GlobalData.mw
            .ShowInTaskbar = False
            .WindowStyle = WindowStyle.SingleBorderWindow
        End With
    End Sub

    ''' <summary>
    ''' Deletes the cooking instructions of currentitemid (set by a right click on rcitems): their
    ''' steps, then their header, and takes the header out of cooklist.
    ''' </summary>
    Public Sub DeleteSelectedCi()
        Dim ci As New CookIns
        ci.ciheaderrec.ciid = CInt(GlobalData.currentitemid)

        If MsgBox("Delete " & GlobalData.currentitemname & " ?", MsgBoxStyle.YesNo, "Delete Cooking Instructions") = MsgBoxResult.No Then
            GlobalData.mw.messages.Text = "Delete cancelled"
            Exit Sub
        End If

        If Not ci.DeleteCookingInstructions() OrElse Not ci.DeleteCiHeader() Then
            GlobalData.mw.messages.Text = "Delete Cooking Instructions failed"
            Beep()
            Exit Sub
        End If

        For Each el As CiHeader In CookIns.cooklist
            If el.ciid = ci.ciheaderrec.ciid Then
                ' Exit For follows at once, so the loop never goes on over the changed list.
                CookIns.cooklist.Remove(el)
                Exit For
            End If
        Next
        GlobalData.mw.messages.Text = "Cooking instructions successfully deleted"
    End Sub

End Module
