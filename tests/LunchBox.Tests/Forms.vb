Imports Grasshopper.Kernel

' Drives modal forms from a timer inside their own message loop, as a user would, and never waits on them.
Module Forms
    Dim failure As Exception

    ' Runs act on the next modal form that opens after this call, then closes it if act left it open.
    Sub OnNextModal(act As Action(Of Form))
        Dim before = Application.OpenForms.Cast(Of Form)().ToList()
        Dim t As New Timer() With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal AndAlso Not before.Contains(x))
                               If f Is Nothing Then Return
                               t.Stop()
                               Try
                                   act(f)
                               Catch ex As Exception
                                   If failure Is Nothing Then failure = ex
                               End Try
                               If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                           End Sub
        t.Start()
    End Sub

    ' Clicks the component's context menu item; act runs on the form it opens.
    Sub ClickMenu(c As GH_Component, text As String, act As Action(Of Form))
        Dim menu As New ContextMenuStrip()
        c.AppendMenuItems(menu)
        OnNextModal(act)
        menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(m) m.Text = text).PerformClick()
        Dim f = failure
        failure = Nothing
        If f IsNot Nothing Then Throw f
    End Sub

    Function Find(Of T As Control)(f As Form, name As String) As T
        Return DirectCast(CObj(f.Controls.Find(name, True).Single()), T)
    End Function
End Module
