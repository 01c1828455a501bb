Imports System.Reflection
Imports BelneBex

' Drives a form through its own handlers and answers the modal windows they open, as a user would.
Friend Module Window
    Private Const Members As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance

    ' The main window, shown, after its Load and the first activation a window manager would give it.
    Friend Function Open() As AddMovie
        Installed.Setup()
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

    Friend Sub SetField(ByVal o As Object, ByVal strName As String, ByVal value As Object)
        o.GetType().GetField(strName, Members).SetValue(o, value)
    End Sub

    Private Function Controls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    ' Runs act and answers each modal window it opens, in turn, with the next answer; a window with no answer
    ' left is closed and fails the test.
    Friend Sub Answering(ByVal act As Action, ParamArray answers() As Action(Of Form))
        Dim queue As New Queue(Of Action(Of Form))(answers)
        Dim unexpected As New List(Of String)
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim d = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso x.Visible AndAlso Not seen.Contains(x))
                               If d Is Nothing Then Return
                               seen.Add(d)
                               If queue.Count = 0 Then
                                   unexpected.Add(d.Text & ": " & String.Join(" ", Controls(d).Select(Function(c) c.Text)))
                                   d.Close()
                               Else
                                   queue.Dequeue()(d)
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

    ' Picks a file in a file dialog.
    Friend Function File(ByVal strPath As String) As Action(Of Form)
        Return Type(strPath, "Open")
    End Function

    ' Picks a folder in a folder dialog.
    Friend Function Folder(ByVal strPath As String) As Action(Of Form)
        Return Sub(d)
                   Dim tree = Controls(d).OfType(Of TreeView).First()
                   tree.GetType().GetProperty("SelectedPath").SetValue(tree, strPath)
                   Press("OK")(d)
               End Sub
    End Function

    ' Does something with a dialog of the program, then presses one of its buttons.
    Friend Function Use(Of T As Form)(ByVal act As Action(Of T), Optional ByVal strButton As String = "btnOK") As Action(Of Form)
        Return Sub(d)
                   act(CType(d, T))
                   If strButton <> "" Then Press(strButton)(d)
               End Sub
    End Function
End Module
