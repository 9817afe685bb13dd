Public Class Smoke
    <Fact>
    Public Sub Opens()
        Braretix.Shared.Runtime.ErrorManager.ShowMessages = False
        Dim text = Ui.Run(Async Function()
                              Dim f = QuaroRio.My.MyExtension.FormUpdater
                              f.Show()
                              Await Ui.WaitUntil(Function() f.StatusBarMain.Panels("filesSelected").Text <> "")
                              Await Task.Delay(3000)
                              Return f.StatusBarMain.Panels("status").Text & "|" & f.lvwUpdates.Items.Count
                          End Function)
        Assert.Equal("|0", text)
    End Sub
End Class
