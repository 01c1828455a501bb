' Defines part of a Windows Forms window for entering and editing movie titles, and serves as the
' program's entry point. The shared Main starts a message loop on a new instance, and the
' constructor builds the controls. Instance fields hold theme colours, localization documents,
' genre, series, category and disc lists, and edit state that persist between event handlers.
' Controls are declared WithEvents so their handlers can bind to them.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO.IsolatedStorage

Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form


    'defina as cores inicias dos componentes.  as cores podem mudar de acordo com o tema selecionado
    Dim grad1 As Color = Color.FromArgb(165, 194, 245)
    Dim grad2 As Color = Color.FromArgb(209, 232, 255)
    Dim grad3 As Color = Color.FromArgb(255, 210, 151)
    Dim grad4 As Color = Color.FromArgb(241, 241, 231)
    Dim linhalight As Color = Color.FromArgb(169, 184, 215)
    Dim linha As Color = Color.FromArgb(10, 47, 115)
    Dim hshDataProviders As New Hashtable
    Dim strDirectorName As String = ""
    Dim strDirectorDataProvider As String = ""
    Dim strDirectorIdentifier As String = ""
    Dim strFocusTableHtml As String = ""
    Dim bolFirstLoad As Boolean = True

    Dim xmlLocalization As XmlDocument = Nothing
    Dim xmlLocalizationDefault As XmlDocument = Nothing

    Dim strDataProviderName As String = ""
    Dim strDataProviderId As String = ""
    ''' <summary>
    ''' Thirty fixed genre names, alphabetical except for "Other", which is kept last.
    ''' </summary>
    Dim aryGenres() As String = {"Accessories", "Action", "Adult", "Adventure", "Animation", "Anime", _
     "Classic", "Comedy", "Crime", "Documentary", "Drama", "Family", "Fantasy", _
     "Film-Noir", "Foreign", "Horror", "Martial Arts", "Music", "Musical", "Mystery", _
     "Romance", "Science-Fiction", "Short", "Special Interest", "Sports", _
     "Suspense/Thriller", "Television", "War", "Western", "Other"}

    ''' <summary>
    ''' Each list is created empty for every new form and is untyped, so it accepts any object.
    ''' </summary>
    Dim aryItemGenres As New ArrayList
    Dim aryItemSeries As New ArrayList
    Dim aryItemCategories As New ArrayList
    Dim aryItemDiscs As New ArrayList
    Dim bolCoverChanged As Boolean = False

    Dim strCoverGuid As String = ""
    ''' <summary>
    ''' Both start at -1 rather than 0, so the starting state can be told apart from a zero value.
    ''' </summary>
    Dim intLocalTrailerType As Integer = -1
    Dim intTitleEditing As Integer = -1

    Public StatusBar As New AddMovie.ProgressStatus

    ''' <summary>
    ''' Windows Forms, and dialogs such as OpenFileDialog, need a single-threaded apartment, so the
    ''' entry point is marked STAThread.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Application.Run blocks until this form closes, and closing the form ends the program.
        Application.Run(New BelneBex.AddMovie)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Visual styles must be enabled before InitializeComponent creates the controls, or the
        ' controls keep the classic look.
        Application.EnableVisualStyles()
        Application.DoEvents()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The components container is released only when disposing is True, meaning an explicit
    ''' Dispose call. The base class is called in either case.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because this field is Shared, one value is seen by every AddMovie instance.
    ''' </summary>
    Public Shared strImportStatus As String = ""
    ''' <summary>
    ''' WithEvents lets handlers declared with Handles attach to these controls automatically.
    ''' </summary>
    Friend WithEvents OpenCoverFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents lstResults As System.Windows.Forms.ListBox
    Friend WithEvents btnAddTitle As System.Windows.Forms.Button
    Friend WithEvents btnSelectCover As System.Windows.Forms.Button
    Friend WithEvents picCover As System.Windows.Forms.PictureBox
    Friend WithEvents txtLocalTitle As System.Windows.Forms.TextBox
    Friend WithEvents txtOriginalTitle As System.Windows.Forms.TextBox
    Friend WithEvents txtProductionYear As System.Windows.Forms.TextBox
    Friend WithEvents txtDVDRelease As System.Windows.Forms.TextBox
    Friend WithEvents txtRating As System.Windows.Forms.TextBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents txtRuntime As System.Windows.Forms.TextBox
    Friend WithEvents lblRuntime As System.Windows.Forms.Label
    Friend WithEvents txtDirector As System.Windows.Forms.TextBox
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents lblEdit As System.Windows.Forms.Label
    Friend WithEvents cmbMovies As System.Windows.Forms.ComboBox
    Friend WithEvents btnCancelEdit As System.Windows.Forms.Button
    Friend WithEvents btnDeleteTitle As System.Windows.Forms.Button
    Friend WithEvents txtTagLine As System.Windows.Forms.TextBox
    Friend WithEvents lblTagLine As System.Windows.Forms.Label
    Friend WithEvents chkWatched As System.Windows.Forms.CheckBox
    Friend WithEvents lstActors As System.Windows.Forms.ListBox
    Friend WithEvents cmbMPAARating As System.Windows.Forms.ComboBox
    Friend WithEvents txtMPAARatingCause As System.Windows.Forms.TextBox
    Friend WithEvents lblMPAARatingCause As System.Windows.Forms.Label
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents lblOriginalTitle As System.Windows.Forms.Label
End Class
