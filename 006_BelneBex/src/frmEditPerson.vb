' A dialog edits the name, optional character, biography and photo of the itmPerson item, writing
' changes back into that same object. Load fills the fields from the item and moves the biography
' box depending on whether a character exists. Choosing a picture sets bolPictureChanged. OK
' copies the text back and, only when that flag is set, replaces the stored photo with a JPEG
' under a new GUID name in the Photos folder beside the database.
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32

Public Class frmEditPerson
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set only after an image loads successfully in btnSelectPicture_Click. btnOK_Click reads it
    ''' to decide whether to replace the photo file.
    ''' </summary>
    Private bolPictureChanged As Boolean = False
    ''' <summary>
    ''' The caller must assign this before the form loads, because Load reads it without a check.
    ''' </summary>
    Public itmPerson As PersonListItem
    Public bolEdit As Boolean = False

    Private Sub EditPerson_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = LocalizationString(10673, "", False)
        lblName.Text = LocalizationString(10670, "", False)
        lblBiography.Text = LocalizationString(10671, "", False)
        lblCharacter.Text = LocalizationString(10702, "", False)
        btnSelectPicture.Text = LocalizationString(10672, "", False)

        ' With no character, the character row is hidden and the biography moves up 24 pixels (56
        ' to 32) and grows by 24 (152 to 176) to fill the gap.
        If (itmPerson.Character Is Nothing) Then
            lblCharacter.Visible = False
            txtCharacter.Visible = False
            txtBiography.Height = 176
            txtBiography.Location = New System.Drawing.Point(96, 32)
            lblBiography.Location = New System.Drawing.Point(8, 32)
        Else
            lblCharacter.Visible = True
            txtCharacter.Visible = True
            txtCharacter.Text = itmPerson.Character
            txtBiography.Height = 152
            txtBiography.Location = New System.Drawing.Point(96, 56)
            lblBiography.Location = New System.Drawing.Point(8, 56)
        End If

        txtName.Text = itmPerson.Name
        txtBiography.Text = itmPerson.Biography

        If itmPerson.ImageFile <> "" Then
            If System.IO.File.Exists(CStr(GetDatabasePath & "\Photos\" & itmPerson.ImageFile & ".jpg")) Then
                picPhoto.Image = Image.FromFile(CType(GetDatabasePath & Path.DirectorySeparatorChar & "Photos" & Path.DirectorySeparatorChar & itmPerson.ImageFile & ".jpg", String))
            End If
        End If

        ' When True, the name is shown but cannot be changed.
        If bolEdit = True Then
            txtName.ReadOnly = True
        End If

        Me.CancelButton = btnCancel
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel

        btnCancel.Text = LocalizationString(10604, "", False)
        btnOK.Text = LocalizationString(10605, "", False)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        itmPerson.Name = txtName.Text
        ' The character is written only when the item already had one, so a hidden field never
        ' sets it.
        If itmPerson.Character IsNot Nothing Then itmPerson.Character = txtCharacter.Text
        itmPerson.Biography = txtBiography.Text

        If bolPictureChanged = True Then
            Dim Filename As String

            ' Delete errors are ignored so the new photo is still saved.
            If System.IO.File.Exists(CStr(GetDatabasePath & "\Photos\" & itmPerson.ImageFile & ".jpg")) Then
                Try
                    System.IO.File.Delete(CStr(GetDatabasePath & "\Photos\" & itmPerson.ImageFile & ".jpg"))
                Catch ex As Exception
                End Try
            End If

            ' A fresh GUID name each time keeps the new file from colliding with the old one.
            Filename = Guid.NewGuid.ToString()
            itmPerson.ImageFile = Filename
            itmPerson.ImageHeight = picPhoto.Image.Height
            itmPerson.ImageWidth = picPhoto.Image.Width

            picPhoto.Image.Save(CStr(GetDatabasePath & Path.DirectorySeparatorChar & "Photos" & Path.DirectorySeparatorChar & Filename & ".jpg"))
            ' Releases the image once it is saved, since the form closes next.
            picPhoto.Image.Dispose()
            picPhoto.Image = Nothing
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub picPhoto_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picPhoto.Click
        ' Clicking the photo opens the same file dialog as the button.
        btnSelectPicture_Click(Nothing, Nothing)
    End Sub

    Private Sub btnSelectPicture_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelectPicture.Click
        SelectFile.Title = LocalizationString(10683, "", False)
        SelectFile.FileName = CStr(GetUserConfiguration("LastAddedPhotoFile", "", ""))

        If SelectFile.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            SetUserConfiguration("LastAddedPhotoFile", SelectFile.FileName, "", True)

            Try
                ' This frees the previous image and its file lock before loading. A file that
                ' cannot be read leaves no picture and no change to save.
                If picPhoto.Image IsNot Nothing Then
                    picPhoto.Image.Dispose()
                    picPhoto.Image = Nothing
                End If

                picPhoto.Image = Image.FromFile(SelectFile.FileName)
                bolPictureChanged = True
            Catch ex As Exception
                bolPictureChanged = False
            End Try
        End If
    End Sub
End Class
