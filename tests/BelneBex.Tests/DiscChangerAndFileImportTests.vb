Imports BelneBex
Imports Microsoft.Win32

' The disc list, the changer settings and the text file pick of an import, each answered as a user would.
Public Class DiscChangerAndFileImportTests
    Inherits WindowTest

    ' Opens the disc dialog on these discs, does act in it, presses OK; returns each disc as "label type location slot".
    Private Function Discs(ByVal act As Action(Of Form), ParamArray lstDiscs() As DiscListItem) As String()
        Field(f, "aryItemDiscs").Clear()
        Field(f, "aryItemDiscs").AddRange(lstDiscs)
        Answering(Sub() Handle(f, "btnDiscs_Click"), Use(Of Form)(act))
        Return CType(Field(f, "aryItemDiscs"), Collections.IEnumerable).Cast(Of DiscListItem).Select(Function(x) String.Join(" ", x.Label, x.LocationType, x.Location, x.Slot)).ToArray()
    End Function

    ' Deleting the disc shown, just renamed, leaves the others as they were.
    <Fact> Public Sub DeletedDiscLeavesTheOthers()
        Assert.Equal({"Disc 2 3 Shelf 2 ", "Disc 3 3 Shelf 3 "}, Discs(Sub(d)
                                                                         Field(d, "txtName").Text = "Disc 9"
                                                                         Handle(d, "btnDeleteItem_Click")
                                                                     End Sub,
                                                                     New DiscListItem("Disc 1", 3, "Shelf 1", ""), New DiscListItem("Disc 2", 3, "Shelf 2", ""), New DiscListItem("Disc 3", 3, "Shelf 3", "")))
    End Sub

    ' A changer disc whose location type is changed away and back keeps its slot.
    <Fact> Public Sub ChangerDiscTypedBackKeepsItsSlot()
        Registry.CurrentUser.CreateSubKey("Software\BelneBex\DVD Changers\Changer A").SetValue("Type", "Sony DVP-CX777ES")
        Dim kind = Sub(d As Form, i As Integer) Field(d, "cmbLocationType").SelectedItem = Items(d, "cmbLocationType").First(Function(x) x.Item = i)
        Assert.Equal({"Disc 1 4 changer a 12"}, Discs(Sub(d)
                                                          kind(d, 3)
                                                          kind(d, 4)
                                                      End Sub, New DiscListItem("Disc 1", 4, "changer a", "12")))
    End Sub

    ' Save on a changer whose port has no entry in the port box (none of its entries chosen) keeps the changer's port.
    <Fact> Public Sub ChangerSavedWithNoPortChosen()
        Registry.CurrentUser.CreateSubKey("Software\BelneBex\DVD Changers\Changer B").SetValue("COM", 12)
        Dim intPort As Integer = -1
        Answering(Sub() Handle(f, "mitDVDChangers_Click"), Use(Of frmConfigureChangers)(Sub(d)
                                                                                           Pick(d, "lstChangers", "changer b")
                                                                                           Field(d, "cmbType").SelectedIndex = 0
                                                                                           Handle(d, "btnUpdate_Click")
                                                                                           intPort = Items(d, "lstChangers").Last().Port
                                                                                       End Sub, "btnCancel"))
        Registry.CurrentUser.DeleteSubKey("Software\BelneBex\DVD Changers\Changer B")
        Assert.Equal(12, intPort)
    End Sub

    ' A disc number too large for a number of discs shows the title alone, as a disc text that is no number does.
    <Fact> Public Sub ImportFileWithAHugeDiscNumber()
        Dim strTitles As String = Nothing
        Answering(Sub() Handle(f, "mitTextFile_Click"), Use(Of FileImport)(Sub(d)
                                                                              Answering(Sub() Handle(d, "btnSelectFile_Click"), File(NewFile("discs.txt", "Alien" & vbTab & "3" & vbLf & "Brazil" & vbTab & "99999999999" & vbLf)))
                                                                              strTitles = Text(d, "txtTitles")
                                                                          End Sub, "btnCancel"))
        Assert.Equal("Alien (Disc 3)" & vbCrLf & "Brazil" & vbCrLf, strTitles)
    End Sub
End Class
