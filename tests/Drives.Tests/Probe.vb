Public Class Probe
    <Fact> Public Sub Env()
        Assert.Equal("/tmp/drives-tests/home", Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        Assert.Equal("/tmp/drives-tests/home/.config", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
    End Sub
End Class
