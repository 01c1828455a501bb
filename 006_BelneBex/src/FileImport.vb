' Lets the user pick a tab-separated text file of movie titles and preview its entries before
' importing. Choosing a file stores its path in the shared strImportFile and appends a preview
' line for each line that has a title to txtTitles. Import then closes the dialog with OK and
' Cancel closes it with Cancel. Captions come from LocalizationString on a separate AddMovie
' instance. GetNodeAttribute is a standalone helper for reading XML attributes with a fallback.
#Region " Imports "

Imports System.ComponentModel
Imports System.IO
Imports System.Xml

#End Region

Public Class FileImport

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " module property "

    ''' <summary>
    ''' This is a new AddMovie instance, used here only to look up localised strings.
    ''' </summary>
    Private frmParent As New AddMovie
    Public Shared strImportFile As String = Nothing

#End Region

#Region " Form Events "

    Private Sub FileImport_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' apply localisation strings
        SetLocalizationStrings()
        ' set buttons
        Me.CancelButton = btnCancel
        Me.CancelButton.DialogResult = DialogResult.Cancel

        Me.AcceptButton = btnImport
        Me.AcceptButton.DialogResult = DialogResult.OK
    End Sub

#End Region

#Region " Private Methods "

    Private Sub SetLocalizationStrings()
        Me.Text = frmParent.LocalizationString(10282, "")
        lblDescription.Text = frmParent.LocalizationString(10283, "")
        btnSelectFile.Text = frmParent.LocalizationString(10284, "")
        btnImport.Text = frmParent.LocalizationString(10285, "")
        btnCancel.Text = frmParent.LocalizationString(10286, "")
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub btnSelectFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectFile.Click
        If dlgOpenFile.ShowDialog(Me) = DialogResult.OK Then
            strImportFile = dlgOpenFile.FileName
            Dim line As String
            Dim str() As String
            Dim movietitle As String
            Dim discid As Integer
            Using objStreamReader As StreamReader = New StreamReader(strImportFile)
            line = Nothing
            Do
                line = objStreamReader.ReadLine()
                If Not line Is Nothing Then
                    ' Field 0 is the title and field 1, if present, is the disc number; any
                    ' further fields are ignored.
                    str = Split(line, vbTab)
                    movietitle = ""
                    discid = 0
                    movietitle = str(0)
                    ' A missing or non-numeric second field leaves discid at 0. A numeric value
                    ' beyond Integer range, such as 99999999999, throws OverflowException and is
                    ' also reset to 0.
                    If UBound(str) > 0 AndAlso IsNumeric(str(1)) Then
                        Try
                            discid = CInt(str(1))
                        Catch ex As OverflowException
                            discid = 0
                        End Try
                    End If
                    If Not movietitle = "" Then
                        ' A disc number of 0 shows the title alone, so "Alien<tab>2" previews as
                        ' "Alien (Disc 2)" but "Alien<tab>x" previews as "Alien".
                        If Not discid = 0 Then
                            ' Text is appended, so picking another file adds to the existing
                            ' preview instead of replacing it.
                            txtTitles.Text = txtTitles.Text & movietitle & " (Disc " & CInt(discid) & ")" & vbCrLf
                        Else
                            txtTitles.Text = txtTitles.Text & movietitle & vbCrLf
                        End If
                    End If
                End If
            Loop Until line Is Nothing
            objStreamReader.Close()
            End Using
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns the named attribute's value, or DefaultValue when the node is Nothing or has no such
    ''' attribute.
    ''' </summary>
    Public Function GetNodeAttribute(ByVal Node As XmlNode, ByVal AttributeName As String, ByVal DefaultValue As String) As String
        If Not Node Is Nothing Then
            Dim XmlAtt As XmlAttribute = CType(Node.Attributes.GetNamedItem(AttributeName), XmlAttribute)
            If XmlAtt Is Nothing Then
                Return DefaultValue
            Else
                Return XmlAtt.Value
            End If
        End If
        Return DefaultValue
    End Function

End Class
