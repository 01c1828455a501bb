' Resets the movie entry form's edit state and builds a summary of where a title's discs are
' stored. LocationString reads aryItemDiscs, the list that CancelEdit replaces with an empty one,
' so after a reset it describes zero discs. CancelEdit returns the entry fields to a blank
' new-title state and sets intTitleEditing to -1. The cancel button calls it directly, and the
' delete handler reaches it through the cancel handler after removing the title and reloading the
' movie list.
#Region " Imports "
Imports System.Web
Imports System.Data.OleDb
Imports System.Drawing.Color
#End Region

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form


#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' With exactly one disc, the text names that disc's location type. With any other count,
    ''' including zero, it gives the count and a wording chosen by the mix of location types.
    ''' </summary>
    Private Function LocationString() As [String]
        Dim locString As [String] = ""

        If aryItemDiscs.Count = 1 Then
            Dim disc As DiscListItem = DirectCast(aryItemDiscs(0), DiscListItem)
            If disc.LocationType = LocationTypes.DriveLetter Or disc.LocationType = LocationTypes.NetworkPath Then
                locString = LocalizationString(10566, "") & (" (" & disc.Location & ")")
            ElseIf disc.LocationType = LocationTypes.NetworkChanger Then
                ' The localized format string receives the location as argument 0 and the slot as
                ' argument 1.
                locString = [String].Format(LocalizationString(10579, ""), disc.Location, disc.Slot)
            Else
                locString = LocalizationString(10570, "") & " (" & disc.Label & ")"
            End If
        Else
            Dim bolReturnCount As Boolean = True
            Dim bolReturnLabels As Boolean = True
            Dim bolReturnChangers As Boolean = True
            Dim strDiscLabels As [String] = ""
            ' Any disc not on a drive letter or network path adds its label and rules out the
            ' plain count wording, and any network changer disc also rules out the labelled
            ' wording. Example: one drive disc plus one labelled non-changer disc gives "2 "
            ' followed by the 10569 text and that label in parentheses.
            For Each disc As DiscListItem In aryItemDiscs
                If Not (disc.LocationType = LocationTypes.DriveLetter Or disc.LocationType = LocationTypes.NetworkPath) Then
                    bolReturnCount = False
                    strDiscLabels += disc.Label & ", "
                End If
                If disc.LocationType = LocationTypes.NetworkChanger Then
                    bolReturnChangers = False
                End If
            Next
            If strDiscLabels <> "" Then
                ' Drops the trailing comma and space left after the last label; skipped when no
                ' label was added, so Substring never gets a negative length.
                strDiscLabels = strDiscLabels.Substring(0, strDiscLabels.Length - 2)
            End If

            If bolReturnCount Then
                locString = (CStr(aryItemDiscs.Count) + " ") & LocalizationString(10567, "")
            ElseIf bolReturnChangers Then
                locString = CStr(aryItemDiscs.Count) + " " & LocalizationString(10569, "") & " (" & strDiscLabels & ")"
            Else
                locString = (CStr(aryItemDiscs.Count) + " ") & LocalizationString(10568, "")
            End If
        End If

        LocationString = locString
    End Function

    Private Sub CancelEdit(Optional ByVal bolClearCover As Boolean = True)
        sbpStatus.Text = ""
        ' The collection number is refilled from Common.GetNextCollectionNumber rather than
        ' cleared, so a new entry starts already numbered.
        txtCollectionNumber.Text = Common.GetNextCollectionNumber(Nothing)
        txtLocalTitle.Text = ""
        txtOriginalTitle.Text = ""
        txtProductionYear.Text = ""
        txtDVDRelease.Text = ""
        txtRating.Text = ""
        txtLocalTrailer.Text = ""
        txtRuntime.Text = ""
        txtDescription.Text = ""
        txtTagLine.Text = ""
        txtDirector.Text = ""
        cmbMPAARating.SelectedIndex = -1
        txtMPAARatingCause.Text = ""
        chkWatched.Checked = False
        lstActors.Items.Clear()
        ' New empty lists replace the old ones, so LocationString afterwards sees no discs.
        aryItemSeries = New ArrayList
        aryItemGenres = New ArrayList
        aryItemCategories = New ArrayList
        aryItemDiscs = New ArrayList
        lblLocation.Text = ""

        ' Passing False keeps the current cover image and its chosen file name while the rest of
        ' the form is reset.
        If bolClearCover Then
            If Not picCover.Image Is Nothing Then
                picCover.Image.Dispose()
                picCover.Image = Nothing
            End If
            OpenCoverFile.FileName = ""
        End If

        btnCancelEdit.Enabled = False
        btnDeleteTitle.Visible = False
        btnAddTitle.Text = LocalizationString(10022, "")
        ' -1 marks that no existing title is being edited.
        intTitleEditing = -1
    End Sub

    Private Sub btnCancelEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelEdit.Click
        CancelEdit()
    End Sub

    Private Sub btnDeleteTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteTitle.Click
        Dim liTemp As ListItem = DirectCast(cmbMovies.SelectedItem, ListItem)

        ' %1 in the localized prompt is replaced with the selected title's text; nothing is
        ' deleted unless Yes is chosen.
        If MsgBox(Replace(LocalizationString(10079, ""), "%1", liTemp.Text), MsgBoxStyle.YesNo, LocalizationString(10545, "")) = MsgBoxResult.Yes Then
            Dim intTemp As Integer = CInt(liTemp.Item)
            If Not picCover.Image Is Nothing Then
                picCover.Image.Dispose()
                picCover.Image = Nothing
            End If
            Common.DeleteTitle(intTemp)
            sbpStatus.Text = LocalizationString(10080, "")
            PopulateCmbMovies()
            ' Resets the form through the cancel handler, which disposes the cover only if one is
            ' still set.
            btnCancelEdit_Click(Nothing, Nothing)
        End If

    End Sub


End Class
