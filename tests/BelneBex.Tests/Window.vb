Imports System.Reflection
Imports BelneBex

' Drives a form through its own handlers and answers the modal windows they open, as a user would.
Friend Module Window
    Private Const Members As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance

    ' The main window, shown, after its Load and the first activation a window manager would give it.
    Friend Function Open() As AddMovie
        Dim f As New AddMovie
        f.Show()
        Application.DoEvents()
        Handle(f, "AddMovie_Activated")
        Return f
    End Function

    ' Calls a form's own handler or method by name; a handler gets (the form, EventArgs.Empty).
    Friend Function Handle(ByVal o As Object, ByVal strName As String, ParamArray args() As Object) As Object
        Dim m = o.GetType().GetMethods(Members).First(Function(x) x.Name = strName)
        If args.Length = 0 Then args = m.GetParameters().Select(Function(p) If(p.IsOptional, p.DefaultValue, If(p.ParameterType Is GetType(EventArgs), EventArgs.Empty, o))).ToArray()
        Return m.Invoke(o, args)
    End Function

    ' A control or field of a form by name (WithEvents fields are properties).
    Friend Function Field(ByVal o As Object, ByVal strName As String) As Object
        Dim p = o.GetType().GetProperty(strName, Members)
        Return If(p IsNot Nothing, p.GetValue(o), o.GetType().GetField(strName, Members).GetValue(o))
    End Function

    Private Function Controls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    ' Runs act and answers each modal window it opens, in turn, with the next answer; a window with no answer
    ' left, or whose answer fails, is closed and fails the test.
    Friend Sub Answering(ByVal act As Action, ParamArray answers() As Action(Of Form))
        Dim queue As New Queue(Of Action(Of Form))(answers)
        Dim unexpected As New List(Of String)
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               seen.RemoveWhere(Function(x) Not x.Visible) ' a dialog shown again is a new question
                               Dim d = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso x.Visible AndAlso Not seen.Contains(x))
                               If d Is Nothing Then Return
                               seen.Add(d)
                               If queue.Count = 0 Then
                                   unexpected.Add(d.Text & ": " & Message(d))
                                   ' a program that asks again and again would never return: end the test run
                                   If unexpected.Count > 10 Then Console.Error.WriteLine(String.Join(vbLf, unexpected)) : Environment.Exit(3)
                                   d.Close()
                               Else
                                   Try
                                       queue.Dequeue()(d)
                                   Catch ex As Exception ' a failed answer leaves no window open behind it
                                       unexpected.Add(d.Text & ": " & ex.Message)
                                       d.Close()
                                   End Try
                               End If
                           End Sub
        t.Start()
        Try
            act()
        Finally
            t.Dispose()
        End Try
        Assert.Empty(unexpected)
        Assert.Empty(queue)
    End Sub

    ' Presses the button with this caption or name.
    Friend Function Press(ByVal strButton As String) As Action(Of Form)
        Return Sub(d) Controls(d).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = strButton OrElse b.Name = strButton).PerformClick()
    End Function

    ' Types into the window's text box (a file dialog's file name box), then presses the button.
    Friend Function Type(ByVal strText As String, Optional ByVal strButton As String = "OK") As Action(Of Form)
        Return Sub(d)
                   Controls(d).First(Function(c) TypeOf c Is TextBox OrElse (TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown)).Text = strText
                   Press(strButton)(d)
               End Sub
    End Function

    ' Picks a file in a file dialog. Mono's dialog makes thumbnails of the pictures it lists on a thread that holds a
    ' lock while it waits for this one, and Open takes that lock: the lock is taken here first, letting the thread's
    ' waiting calls run, and held while Open is pressed.
    Friend Function File(ByVal strPath As String) As Action(Of Form)
        Return Sub(d)
                   Dim view = Controls(d).First(Function(c) c.GetType().Name = "MWFFileView")
                   Dim thumbs = view.GetType().GetField("thumbCreator", Members).GetValue(view)
                   Dim lock = If(thumbs Is Nothing, New Object, thumbs.GetType().GetField("lockobject", Members).GetValue(thumbs))
                   While Not Threading.Monitor.TryEnter(lock)
                       Application.DoEvents()
                   End While
                   Try
                       Type(strPath, "Open")(d)
                   Finally
                       Threading.Monitor.Exit(lock)
                   End Try
               End Sub
    End Function

    ' Picks a folder in a folder dialog (Mono's window of a FolderBrowserDialog, which it names its owner).
    Friend Function Folder(ByVal strPath As String) As Action(Of Form)
        Return Sub(d)
                   CType(d.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(d), FolderBrowserDialog).SelectedPath = strPath
                   Press("OK")(d)
               End Sub
    End Function

    ' The text a message box shows (Mono's keeps it in a field), else the texts of the window's controls.
    Private Function Message(ByVal d As Form) As String
        Dim text = d.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(text IsNot Nothing, text.GetValue(d), String.Join(" ", Controls(d).Select(Function(c) c.Text)))
    End Function

    ' Reads the text a message box shows, then presses its button.
    Friend Function Read(ByVal shown As List(Of String), Optional ByVal strButton As String = "OK") As Action(Of Form)
        Return Sub(d)
                   shown.Add(Message(d))
                   Press(strButton)(d)
               End Sub
    End Function

    ' Does something with a dialog of the program, then presses one of its buttons.
    Friend Function Use(Of T As Form)(ByVal act As Action(Of T), Optional ByVal strButton As String = "btnOK") As Action(Of Form)
        Return Sub(d)
                   act(CType(d, T))
                   If strButton <> "" Then Press(strButton)(d)
               End Sub
    End Function

    Friend Function Text(ByVal f As Form, ByVal strName As String) As String
        Return Field(f, strName).Text
    End Function

    Friend Function Items(ByVal f As Form, ByVal strName As String) As IEnumerable(Of Object)
        Return CType(Field(f, strName).Items, Collections.IEnumerable).Cast(Of Object)()
    End Function

    ' Selects the item shown as strText in a list or combo box of the form.
    Friend Sub Pick(ByVal f As Form, ByVal strName As String, ByVal strText As String)
        Field(f, strName).SelectedItem = Items(f, strName).First(Function(i) i.ToString() = strText)
    End Sub

    ' Adds a title typed by hand; one with no disc is kept in the folder given, else "offline"; returns its id.
    Friend Function AddTyped(ByVal f As AddMovie, ByVal strTitle As String, Optional ByVal strFolder As String = Nothing) As Integer
        Field(f, "txtLocalTitle").Text = strTitle
        Field(f, "txtOriginalTitle").Text = strTitle & " (original)"
        Field(f, "txtProductionYear").Text = "1999"
        Field(f, "txtRating").Text = "7"
        Field(f, "txtRuntime").Text = "101"
        Field(f, "cmbMPAARating").SelectedItem = "PG-13"
        Field(f, "txtDescription").Text = "Typed by hand."
        If Field(f, "aryItemDiscs").Count = 0 AndAlso (Field(f, "aryItemSeries").Count = 0 OrElse Not Field(f, "aryItemSeries")(0).ExcludeHolder) Then
            Answering(Sub() Handle(f, "btnAddTitle_Click"), If(strFolder Is Nothing, {Press("btnButton2")}, {Press("btnButton1"), Folder(strFolder)}))
        Else
            Handle(f, "btnAddTitle_Click")
        End If
        Return Scalar("SELECT intId FROM tblTitles WHERE nvcLocalTitle = '" & strTitle & "' ORDER BY intId DESC")
    End Function

    ' A file of this test run (folders made as needed); a .jpg one is a small picture.
    Friend Function NewFile(ByVal strName As String, Optional ByVal strText As String = "") As String
        Dim strPath = Installed.Temp & "files/" & strName
        Directory.CreateDirectory(Path.GetDirectoryName(strPath))
        If strName.EndsWith(".jpg") Then
            Using b As New Drawing.Bitmap(40, 56)
                b.Save(strPath, Drawing.Imaging.ImageFormat.Jpeg)
            End Using
        Else
            IO.File.WriteAllText(strPath, strText)
        End If
        Return strPath
    End Function
End Module

' Each test gets a fresh main window; exceptions that reach a window's message loop fail the test.
Public MustInherit Class WindowTest
    Implements IDisposable

    Protected ReadOnly f As AddMovie

    Protected Sub New()
        Installed.Setup()
        Installed.Errors.Clear()
        f = Window.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each w In Application.OpenForms.Cast(Of Form).ToList()
            w.Close()
        Next
        ' the closed windows' fonts are freed now, while no window draws: fontconfig, under Mono's drawing library, may
        ' free memory twice when the finalizer thread frees a font while this thread draws, and the test run crashes
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Assert.Empty(Installed.Errors)
    End Sub
End Class
