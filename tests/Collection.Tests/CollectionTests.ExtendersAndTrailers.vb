Imports Microsoft.Win32

' The extender list and the trailer search, on the database and settings CollectionTests makes.
Partial Public Class CollectionTests

    <Fact>
    Public Sub ExtenderNamesWithAnApostropheStayInTheirScriptLiteral()
        With Registry.LocalMachine.CreateSubKey("Software\Microsoft\MediaCenterPeripheral\DeviceTable\{0001}")
            .SetValue("DvcFN", "Tom's Xbox")
            .SetValue("DvcUserAcct", "Mcx1-TOM")
        End With
        Assert.Equal("new Array('Tom\'s Xbox','Mcx1-TOM')", objCollection.GetExtenderDevices())
        Registry.LocalMachine.DeleteSubKeyTree("Software\Microsoft\MediaCenterPeripheral")
    End Sub

    ' a trailer list that failed to load once is loaded again by the next search
    <Fact>
    Public Sub TrailerSearchLoadsAgainAfterAFailedLoad()
        Registry.LocalMachine.CreateSubKey("Software\BelneBex").SetValue("WebService", "http://webservices.media.example/missing/")
        Assert.Equal(0, objCollection.GetSearchCollectionItems("Trailers", "Orbit"))
        Registry.LocalMachine.CreateSubKey("Software\BelneBex").SetValue("WebService", "http://webservices.media.example/")
        Assert.Equal(1, objCollection.GetSearchCollectionItems("Trailers", "Orbit"))
    End Sub
End Class
