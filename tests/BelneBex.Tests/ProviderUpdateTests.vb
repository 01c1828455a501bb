Imports System.Net
Imports System.Xml.Linq
Imports BelneBex

' The data-provider update check at start: the product's web service lists a newer OFDb module.
Public Class ProviderUpdateTests

    <Fact> Public Sub NewerModuleIsOfferedDownloadedAndSwappedInOrNeverAsked()
        Installed.Setup()
        Installed.Errors.Clear()
        Dim x = XDocument.Load(Installed.Root & "/stubs/WebStandIn/data.xml")
        x.Root.<providers>.@modules = Installed.Dir & "Modules/"
        x.Root.<providers>.<provider>.First(Function(p) p.@module = "OFDB.dll").@moduleversion = "101"
        x.Save(Installed.Temp & "update.xml")
        Dim intPort = FreePort()
        ' a process of its own: the stand-in keeps its data in shared fields, which the other tests' stand-in uses
        Dim standIn = Process.Start(New ProcessStartInfo("mono", """" & Installed.Root & "/stubs/WebStandIn/bin/WebStandIn.exe"" " & intPort & " """ & Installed.Temp & "update.xml""") With {.UseShellExecute = False})
        WaitForListener(intPort)
        Dim proxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & intPort & "/")
        Try
            ' "Never update" is remembered, and the next start asks nothing
            Answering(Sub() Window.Open().Close(), Press("Never update"))
            Assert.Equal(1, CInt(Common.GetUserConfiguration("IgnoreDataProviderUpdates", "", 0)))
            Answering(Sub() Window.Open().Close())
            Common.SetUserConfiguration("IgnoreDataProviderUpdates", 0, "", True)

            ' "Update" downloads the module into ModuleUpdates\, which the next start copies into Modules\
            Answering(Sub() Window.Open().Close(), Press("Update"), Press("OK"))
            Assert.Equal(IO.File.ReadAllBytes(Installed.Dir & "Modules/OFDB.dll"), IO.File.ReadAllBytes(Installed.Dir & "ModuleUpdates/OFDB.dll"))
            Answering(Sub() Window.Open().Close(), Press("Later"))
            Assert.False(Directory.Exists(Installed.Dir & "ModuleUpdates"))
        Finally
            WebRequest.DefaultWebProxy = proxy
            standIn.Kill()
        End Try
        Assert.Empty(Installed.Errors)
    End Sub

End Class
