' Lets the movie form take a cover image and search text from an ImportCover dialog, and reacts to
' result selection, the Enter key and the exit menu. Selecting a result passes the chosen provider
' name and item id to LoadData. XML helpers read an attribute, falling back to a default, or write
' one.
Imports System.Drawing
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Xml
Imports Microsoft.Win32

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

#Region "Variables"
#End Region

    Private Sub btnImportCover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImportCover.Click
        Using importCoverForm As New ImportCover
        Dim ctrlItem As Control

        ' Nothing is taken unless the dialog closes with OK; its txtSearch text is copied only
        ' when non-empty, so an empty box keeps this form's search text.
        If importCoverForm.ShowDialog(Me) = DialogResult.OK Then
            For Each ctrlItem In CType(importCoverForm, Control).Controls
                If TypeOf ctrlItem Is TextBox AndAlso ctrlItem.Name = "txtSearch" Then
                    If ctrlItem.Text <> "" Then
                        txtSearch.Text = ctrlItem.Text
                    End If
                End If
            Next

            ' The current image is disposed before being replaced; bolCoverChanged flags the new
            ' cover, and the cover file name is cleared so a previously chosen file no longer
            ' applies.
            If Not importCoverForm.picCover.Image Is Nothing Then
                If Not picCover.Image Is Nothing Then
                    picCover.Image.Dispose()
                    picCover.Image = Nothing
                End If
                picCover.Image = importCoverForm.picCover.Image
                bolCoverChanged = True
                ' Clear the selected cover file
                OpenCoverFile.FileName = ""
            End If
        End If
        End Using
    End Sub

#Region "Private functions"
    ''' <summary>
    ''' DefaultValue is returned both for a null node and for a missing attribute; an attribute that
    ''' is present but empty returns "".
    ''' </summary>
    Public Function GetNodeAttribute(ByVal Node As XmlNode, ByVal AttributeName As String, Optional ByVal DefaultValue As String = "") As String
        If Not Node Is Nothing Then
            Dim Attr As XmlAttribute

            Attr = CType(Node.Attributes.GetNamedItem(AttributeName), XmlAttribute)
            If Attr Is Nothing Then
                Return DefaultValue
            Else
                Return Attr.Value
            End If
        Else
            Return DefaultValue
        End If
    End Function

    ''' <summary>
    ''' SetNamedItem replaces an existing attribute of the same name; False means only that Node was
    ''' null.
    ''' </summary>
    Private Function SetNodeAttribute(ByRef Node As XmlNode, ByVal AttributeName As String, ByVal Value As String) As Boolean
        If Not Node Is Nothing Then
            Dim Attr As XmlAttribute

            Attr = Node.OwnerDocument.CreateAttribute(AttributeName)
            Attr.Value = Value
            Node.Attributes.SetNamedItem(Attr)
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Events"
    Private Sub lstResults_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstResults.SelectedIndexChanged
        Dim itmListItem As ListItem

        ' The provider name is updated even when no result is selected.
        strDataProviderName = CType(cmbProvider.Items(cmbProvider.SelectedIndex), String)
        itmListItem = CType(lstResults.SelectedItem, ListItem)
        If itmListItem Is Nothing Then Exit Sub
        strDataProviderId = CStr(itmListItem.Item)

        LoadData(strDataProviderName, strDataProviderId)
    End Sub

    Private Sub txtSearch_KeyPressed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSearch.KeyPress
        ' Enter runs the search handler with null sender and arguments.
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            btnSearch_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub mitExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitExit.Click
        Me.Close()
    End Sub
#End Region
End Class
