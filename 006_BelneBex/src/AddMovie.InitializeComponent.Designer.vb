Partial Class AddMovie
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AddMovie))
        Me.OpenCoverFile = New System.Windows.Forms.OpenFileDialog
        Me.SelectFolder = New System.Windows.Forms.FolderBrowserDialog
        Me.lblSearch = New System.Windows.Forms.Label
        Me.btnSearch = New System.Windows.Forms.Button
        Me.lstResults = New System.Windows.Forms.ListBox
        Me.btnAddTitle = New System.Windows.Forms.Button
        Me.lblLocalTitle = New System.Windows.Forms.Label
        Me.lblOriginalTitle = New System.Windows.Forms.Label
        Me.lblProductionYear = New System.Windows.Forms.Label
        Me.lblDVDRelease = New System.Windows.Forms.Label
        Me.lblGenre = New System.Windows.Forms.Label
        Me.lblRating = New System.Windows.Forms.Label
        Me.btnSelectCover = New System.Windows.Forms.Button
        Me.picCover = New System.Windows.Forms.PictureBox
        Me.txtLocalTitle = New System.Windows.Forms.TextBox
        Me.txtOriginalTitle = New System.Windows.Forms.TextBox
        Me.txtProductionYear = New System.Windows.Forms.TextBox
        Me.txtDVDRelease = New System.Windows.Forms.TextBox
        Me.txtRating = New System.Windows.Forms.TextBox
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.lblDescription = New System.Windows.Forms.Label
        Me.txtRuntime = New System.Windows.Forms.TextBox
        Me.lblRuntime = New System.Windows.Forms.Label
        Me.txtDirector = New System.Windows.Forms.TextBox
        Me.lblDirector = New System.Windows.Forms.Label
        Me.lstActors = New System.Windows.Forms.ListBox
        Me.lblActors = New System.Windows.Forms.Label
        Me.cmbProvider = New System.Windows.Forms.ComboBox
        Me.txtSearch = New System.Windows.Forms.TextBox
        Me.lblEdit = New System.Windows.Forms.Label
        Me.cmbMovies = New System.Windows.Forms.ComboBox
        Me.btnDeleteTitle = New System.Windows.Forms.Button
        Me.btnCancelEdit = New System.Windows.Forms.Button
        Me.txtTagLine = New System.Windows.Forms.TextBox
        Me.lblTagLine = New System.Windows.Forms.Label
        Me.chkWatched = New System.Windows.Forms.CheckBox
        Me.txtLocalTrailer = New System.Windows.Forms.TextBox
        Me.lblTrailerUrl = New System.Windows.Forms.Label
        Me.lblMPAARating = New System.Windows.Forms.Label
        Me.cmbMPAARating = New System.Windows.Forms.ComboBox
        Me.txtMPAARatingCause = New System.Windows.Forms.TextBox
        Me.lblMPAARatingCause = New System.Windows.Forms.Label
        Me.SelectFile = New System.Windows.Forms.OpenFileDialog
        Me.SelectImportFolder = New System.Windows.Forms.FolderBrowserDialog
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.mitFile = New System.Windows.Forms.MenuItem
        Me.mitDatabase = New System.Windows.Forms.MenuItem
        Me.mitDatabaseOpen = New System.Windows.Forms.MenuItem
        Me.mitImport = New System.Windows.Forms.MenuItem
        Me.mitDVDProfiler = New System.Windows.Forms.MenuItem
        Me.mitOnlineTitles = New System.Windows.Forms.MenuItem
        Me.mitOfflineTitles = New System.Windows.Forms.MenuItem
        Me.mitTextFile = New System.Windows.Forms.MenuItem
        Me.mitTextDataProviderId = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.mitExit = New System.Windows.Forms.MenuItem
        Me.mitConfigure = New System.Windows.Forms.MenuItem
        Me.mitDVDChangers = New System.Windows.Forms.MenuItem
        Me.mitImageMounter = New System.Windows.Forms.MenuItem
        Me.mitSupport = New System.Windows.Forms.MenuItem
        Me.mitForum = New System.Windows.Forms.MenuItem
        Me.mitUpdates = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.mitAbout = New System.Windows.Forms.MenuItem
        Me.btnImportCover = New System.Windows.Forms.Button
        Me.OpenDatabaseFile = New System.Windows.Forms.OpenFileDialog
        Me.lblDateFormat = New System.Windows.Forms.Label
        Me.btnSeries = New System.Windows.Forms.Button
        Me.lblSeries = New System.Windows.Forms.Label
        Me.btnGenres = New System.Windows.Forms.Button
        Me.lblCategories = New System.Windows.Forms.Label
        Me.btnCategories = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnDiscs = New System.Windows.Forms.Button
        Me.txtCollectionNumber = New System.Windows.Forms.TextBox
        Me.lblCollectionNumber = New System.Windows.Forms.Label
        Me.lblSearchResults = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblDataProvider = New System.Windows.Forms.Label
        Me.btnEditActors = New System.Windows.Forms.Button
        Me.btnLocalTrailer = New System.Windows.Forms.Button
        Me.lblLocation = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'OpenCoverFile
        '
        Me.OpenCoverFile.Filter = "JPEG Image|*.jpg|GIF Image|*.gif"
        Me.OpenCoverFile.Title = "Choose cover image"
        '
        'lblSearch
        '
        Me.lblSearch.BackColor = System.Drawing.Color.Transparent
        Me.lblSearch.ForeColor = System.Drawing.Color.Black
        Me.lblSearch.Location = New System.Drawing.Point(8, 8)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(184, 16)
        Me.lblSearch.TabIndex = 47
        Me.lblSearch.Text = "Search for title:"
        '
        'btnSearch
        '
        Me.btnSearch.BackColor = System.Drawing.Color.White
        Me.btnSearch.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSearch.ForeColor = System.Drawing.Color.Navy
        Me.btnSearch.Location = New System.Drawing.Point(339, 24)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.TabIndex = 48
        Me.btnSearch.Text = "Search"
        '
        'lstResults
        '
        Me.lstResults.Location = New System.Drawing.Point(8, 64)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.Size = New System.Drawing.Size(408, 43)
        Me.lstResults.TabIndex = 49
        '
        'btnAddTitle
        '
        Me.btnAddTitle.BackColor = System.Drawing.Color.White
        Me.btnAddTitle.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAddTitle.ForeColor = System.Drawing.Color.Navy
        Me.btnAddTitle.Location = New System.Drawing.Point(8, 504)
        Me.btnAddTitle.Name = "btnAddTitle"
        Me.btnAddTitle.Size = New System.Drawing.Size(96, 23)
        Me.btnAddTitle.TabIndex = 50
        Me.btnAddTitle.Text = "Add Title"
        '
        'lblLocalTitle
        '
        Me.lblLocalTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblLocalTitle.ForeColor = System.Drawing.Color.Black
        Me.lblLocalTitle.Location = New System.Drawing.Point(8, 176)
        Me.lblLocalTitle.Name = "lblLocalTitle"
        Me.lblLocalTitle.Size = New System.Drawing.Size(112, 23)
        Me.lblLocalTitle.TabIndex = 52
        Me.lblLocalTitle.Text = "Local title:"
        Me.lblLocalTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblOriginalTitle
        '
        Me.lblOriginalTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblOriginalTitle.ForeColor = System.Drawing.Color.Black
        Me.lblOriginalTitle.Location = New System.Drawing.Point(8, 200)
        Me.lblOriginalTitle.Name = "lblOriginalTitle"
        Me.lblOriginalTitle.Size = New System.Drawing.Size(112, 23)
        Me.lblOriginalTitle.TabIndex = 53
        Me.lblOriginalTitle.Text = "Original title:"
        Me.lblOriginalTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblProductionYear
        '
        Me.lblProductionYear.BackColor = System.Drawing.Color.Transparent
        Me.lblProductionYear.ForeColor = System.Drawing.Color.Black
        Me.lblProductionYear.Location = New System.Drawing.Point(8, 224)
        Me.lblProductionYear.Name = "lblProductionYear"
        Me.lblProductionYear.Size = New System.Drawing.Size(112, 23)
        Me.lblProductionYear.TabIndex = 54
        Me.lblProductionYear.Text = "Production year:"
        Me.lblProductionYear.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDVDRelease
        '
        Me.lblDVDRelease.BackColor = System.Drawing.Color.Transparent
        Me.lblDVDRelease.ForeColor = System.Drawing.Color.Black
        Me.lblDVDRelease.Location = New System.Drawing.Point(8, 248)
        Me.lblDVDRelease.Name = "lblDVDRelease"
        Me.lblDVDRelease.Size = New System.Drawing.Size(112, 23)
        Me.lblDVDRelease.TabIndex = 55
        Me.lblDVDRelease.Text = "DVD Release:"
        Me.lblDVDRelease.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblGenre
        '
        Me.lblGenre.BackColor = System.Drawing.Color.Transparent
        Me.lblGenre.ForeColor = System.Drawing.Color.Black
        Me.lblGenre.Location = New System.Drawing.Point(8, 272)
        Me.lblGenre.Name = "lblGenre"
        Me.lblGenre.Size = New System.Drawing.Size(112, 23)
        Me.lblGenre.TabIndex = 56
        Me.lblGenre.Text = "Genre:"
        Me.lblGenre.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblRating
        '
        Me.lblRating.BackColor = System.Drawing.Color.Transparent
        Me.lblRating.ForeColor = System.Drawing.Color.Black
        Me.lblRating.Location = New System.Drawing.Point(8, 320)
        Me.lblRating.Name = "lblRating"
        Me.lblRating.Size = New System.Drawing.Size(112, 23)
        Me.lblRating.TabIndex = 57
        Me.lblRating.Text = "Rating (0-10):"
        Me.lblRating.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnSelectCover
        '
        Me.btnSelectCover.BackColor = System.Drawing.Color.White
        Me.btnSelectCover.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSelectCover.ForeColor = System.Drawing.Color.Navy
        Me.btnSelectCover.Location = New System.Drawing.Point(672, 24)
        Me.btnSelectCover.Name = "btnSelectCover"
        Me.btnSelectCover.Size = New System.Drawing.Size(120, 23)
        Me.btnSelectCover.TabIndex = 58
        Me.btnSelectCover.Text = "Select Cover"
        '
        'picCover
        '
        Me.picCover.BackColor = System.Drawing.Color.Transparent
        Me.picCover.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picCover.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picCover.Location = New System.Drawing.Point(672, 56)
        Me.picCover.Name = "picCover"
        Me.picCover.Size = New System.Drawing.Size(120, 168)
        Me.picCover.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picCover.TabIndex = 59
        Me.picCover.TabStop = False
        '
        'txtLocalTitle
        '
        Me.txtLocalTitle.Location = New System.Drawing.Point(120, 176)
        Me.txtLocalTitle.Name = "txtLocalTitle"
        Me.txtLocalTitle.Size = New System.Drawing.Size(296, 20)
        Me.txtLocalTitle.TabIndex = 62
        Me.txtLocalTitle.Text = ""
        '
        'txtOriginalTitle
        '
        Me.txtOriginalTitle.Location = New System.Drawing.Point(120, 200)
        Me.txtOriginalTitle.Name = "txtOriginalTitle"
        Me.txtOriginalTitle.Size = New System.Drawing.Size(296, 20)
        Me.txtOriginalTitle.TabIndex = 63
        Me.txtOriginalTitle.Text = ""
        '
        'txtProductionYear
        '
        Me.txtProductionYear.Location = New System.Drawing.Point(120, 224)
        Me.txtProductionYear.Name = "txtProductionYear"
        Me.txtProductionYear.Size = New System.Drawing.Size(88, 20)
        Me.txtProductionYear.TabIndex = 64
        Me.txtProductionYear.Text = ""
        '
        'txtDVDRelease
        '
        Me.txtDVDRelease.Location = New System.Drawing.Point(120, 248)
        Me.txtDVDRelease.Name = "txtDVDRelease"
        Me.txtDVDRelease.Size = New System.Drawing.Size(88, 20)
        Me.txtDVDRelease.TabIndex = 65
        Me.txtDVDRelease.Text = ""
        '
        'txtRating
        '
        Me.txtRating.Location = New System.Drawing.Point(120, 320)
        Me.txtRating.Name = "txtRating"
        Me.txtRating.Size = New System.Drawing.Size(88, 20)
        Me.txtRating.TabIndex = 67
        Me.txtRating.Text = ""
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(120, 440)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDescription.Size = New System.Drawing.Size(296, 56)
        Me.txtDescription.TabIndex = 72
        Me.txtDescription.Text = ""
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        Me.lblDescription.ForeColor = System.Drawing.Color.Black
        Me.lblDescription.Location = New System.Drawing.Point(8, 440)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(112, 23)
        Me.lblDescription.TabIndex = 71
        Me.lblDescription.Text = "Description:"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtRuntime
        '
        Me.txtRuntime.Location = New System.Drawing.Point(360, 224)
        Me.txtRuntime.Name = "txtRuntime"
        Me.txtRuntime.Size = New System.Drawing.Size(56, 20)
        Me.txtRuntime.TabIndex = 74
        Me.txtRuntime.Text = ""
        '
        'lblRuntime
        '
        Me.lblRuntime.BackColor = System.Drawing.Color.Transparent
        Me.lblRuntime.ForeColor = System.Drawing.Color.Black
        Me.lblRuntime.Location = New System.Drawing.Point(248, 224)
        Me.lblRuntime.Name = "lblRuntime"
        Me.lblRuntime.Size = New System.Drawing.Size(112, 24)
        Me.lblRuntime.TabIndex = 73
        Me.lblRuntime.Text = "Runtime:"
        Me.lblRuntime.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDirector
        '
        Me.txtDirector.Location = New System.Drawing.Point(120, 368)
        Me.txtDirector.Name = "txtDirector"
        Me.txtDirector.Size = New System.Drawing.Size(296, 20)
        Me.txtDirector.TabIndex = 76
        Me.txtDirector.Text = ""
        '
        'lblDirector
        '
        Me.lblDirector.BackColor = System.Drawing.Color.Transparent
        Me.lblDirector.ForeColor = System.Drawing.Color.Black
        Me.lblDirector.Location = New System.Drawing.Point(8, 368)
        Me.lblDirector.Name = "lblDirector"
        Me.lblDirector.Size = New System.Drawing.Size(112, 23)
        Me.lblDirector.TabIndex = 75
        Me.lblDirector.Text = "Director:"
        Me.lblDirector.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lstActors
        '
        Me.lstActors.Location = New System.Drawing.Point(552, 256)
        Me.lstActors.Name = "lstActors"
        Me.lstActors.Size = New System.Drawing.Size(240, 186)
        Me.lstActors.TabIndex = 77
        '
        'lblActors
        '
        Me.lblActors.BackColor = System.Drawing.Color.Transparent
        Me.lblActors.ForeColor = System.Drawing.Color.Black
        Me.lblActors.Location = New System.Drawing.Point(552, 232)
        Me.lblActors.Name = "lblActors"
        Me.lblActors.Size = New System.Drawing.Size(240, 16)
        Me.lblActors.TabIndex = 78
        Me.lblActors.Text = "Actors:"
        '
        'cmbProvider
        '
        Me.cmbProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProvider.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.cmbProvider.Location = New System.Drawing.Point(200, 24)
        Me.cmbProvider.Name = "cmbProvider"
        Me.cmbProvider.Size = New System.Drawing.Size(136, 21)
        Me.cmbProvider.TabIndex = 82
        '
        'txtSearch
        '
        Me.txtSearch.Location = New System.Drawing.Point(8, 24)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(184, 20)
        Me.txtSearch.TabIndex = 46
        Me.txtSearch.Text = ""
        '
        'lblEdit
        '
        Me.lblEdit.BackColor = System.Drawing.Color.Transparent
        Me.lblEdit.ForeColor = System.Drawing.Color.Black
        Me.lblEdit.Location = New System.Drawing.Point(8, 112)
        Me.lblEdit.Name = "lblEdit"
        Me.lblEdit.Size = New System.Drawing.Size(192, 16)
        Me.lblEdit.TabIndex = 84
        Me.lblEdit.Text = "Or select title to edit:"
        '
        'cmbMovies
        '
        Me.cmbMovies.Location = New System.Drawing.Point(8, 128)
        Me.cmbMovies.Name = "cmbMovies"
        Me.cmbMovies.Size = New System.Drawing.Size(328, 21)
        Me.cmbMovies.TabIndex = 85
        '
        'btnDeleteTitle
        '
        Me.btnDeleteTitle.BackColor = System.Drawing.Color.White
        Me.btnDeleteTitle.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDeleteTitle.ForeColor = System.Drawing.Color.Navy
        Me.btnDeleteTitle.Location = New System.Drawing.Point(112, 504)
        Me.btnDeleteTitle.Name = "btnDeleteTitle"
        Me.btnDeleteTitle.Size = New System.Drawing.Size(96, 23)
        Me.btnDeleteTitle.TabIndex = 86
        Me.btnDeleteTitle.Text = "Delete Title"
        Me.btnDeleteTitle.Visible = False
        '
        'btnCancelEdit
        '
        Me.btnCancelEdit.BackColor = System.Drawing.Color.White
        Me.btnCancelEdit.Enabled = False
        Me.btnCancelEdit.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancelEdit.ForeColor = System.Drawing.Color.Navy
        Me.btnCancelEdit.Location = New System.Drawing.Point(339, 128)
        Me.btnCancelEdit.Name = "btnCancelEdit"
        Me.btnCancelEdit.TabIndex = 87
        Me.btnCancelEdit.Text = "Cancel"
        '
        'txtTagLine
        '
        Me.txtTagLine.Location = New System.Drawing.Point(120, 392)
        Me.txtTagLine.Name = "txtTagLine"
        Me.txtTagLine.Size = New System.Drawing.Size(296, 20)
        Me.txtTagLine.TabIndex = 88
        Me.txtTagLine.Text = ""
        '
        'lblTagLine
        '
        Me.lblTagLine.BackColor = System.Drawing.Color.Transparent
        Me.lblTagLine.ForeColor = System.Drawing.Color.Black
        Me.lblTagLine.Location = New System.Drawing.Point(8, 392)
        Me.lblTagLine.Name = "lblTagLine"
        Me.lblTagLine.Size = New System.Drawing.Size(112, 23)
        Me.lblTagLine.TabIndex = 89
        Me.lblTagLine.Text = "Tagline:"
        Me.lblTagLine.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkWatched
        '
        Me.chkWatched.BackColor = System.Drawing.Color.Transparent
        Me.chkWatched.ForeColor = System.Drawing.Color.Black
        Me.chkWatched.Location = New System.Drawing.Point(344, 504)
        Me.chkWatched.Name = "chkWatched"
        Me.chkWatched.Size = New System.Drawing.Size(72, 24)
        Me.chkWatched.TabIndex = 91
        Me.chkWatched.Text = "Watched"
        '
        'txtLocalTrailer
        '
        Me.txtLocalTrailer.Location = New System.Drawing.Point(120, 344)
        Me.txtLocalTrailer.Name = "txtLocalTrailer"
        Me.txtLocalTrailer.Size = New System.Drawing.Size(266, 20)
        Me.txtLocalTrailer.TabIndex = 95
        Me.txtLocalTrailer.Text = ""
        '
        'lblTrailerUrl
        '
        Me.lblTrailerUrl.BackColor = System.Drawing.Color.Transparent
        Me.lblTrailerUrl.ForeColor = System.Drawing.Color.Black
        Me.lblTrailerUrl.Location = New System.Drawing.Point(8, 344)
        Me.lblTrailerUrl.Name = "lblTrailerUrl"
        Me.lblTrailerUrl.Size = New System.Drawing.Size(112, 23)
        Me.lblTrailerUrl.TabIndex = 94
        Me.lblTrailerUrl.Text = "Local trailer:"
        Me.lblTrailerUrl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMPAARating
        '
        Me.lblMPAARating.BackColor = System.Drawing.Color.Transparent
        Me.lblMPAARating.ForeColor = System.Drawing.Color.Black
        Me.lblMPAARating.Location = New System.Drawing.Point(8, 416)
        Me.lblMPAARating.Name = "lblMPAARating"
        Me.lblMPAARating.Size = New System.Drawing.Size(112, 23)
        Me.lblMPAARating.TabIndex = 97
        Me.lblMPAARating.Text = "MPAA Rating:"
        Me.lblMPAARating.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbMPAARating
        '
        Me.cmbMPAARating.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMPAARating.Location = New System.Drawing.Point(120, 416)
        Me.cmbMPAARating.Name = "cmbMPAARating"
        Me.cmbMPAARating.Size = New System.Drawing.Size(64, 21)
        Me.cmbMPAARating.TabIndex = 98
        '
        'txtMPAARatingCause
        '
        Me.txtMPAARatingCause.Location = New System.Drawing.Point(240, 416)
        Me.txtMPAARatingCause.Name = "txtMPAARatingCause"
        Me.txtMPAARatingCause.Size = New System.Drawing.Size(176, 20)
        Me.txtMPAARatingCause.TabIndex = 99
        Me.txtMPAARatingCause.Text = ""
        '
        'lblMPAARatingCause
        '
        Me.lblMPAARatingCause.BackColor = System.Drawing.Color.Transparent
        Me.lblMPAARatingCause.ForeColor = System.Drawing.Color.Black
        Me.lblMPAARatingCause.Location = New System.Drawing.Point(184, 416)
        Me.lblMPAARatingCause.Name = "lblMPAARatingCause"
        Me.lblMPAARatingCause.Size = New System.Drawing.Size(56, 23)
        Me.lblMPAARatingCause.TabIndex = 100
        Me.lblMPAARatingCause.Text = "Cause:"
        Me.lblMPAARatingCause.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SelectImportFolder
        '
        Me.SelectImportFolder.Description = "Select folder where DVD Profiler is installed"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mitFile, Me.mitConfigure, Me.mitSupport})
        '
        'mitFile
        '
        Me.mitFile.Index = 0
        Me.mitFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mitDatabase, Me.mitImport, Me.MenuItem5, Me.mitExit})
        Me.mitFile.Text = "File"
        '
        'mitDatabase
        '
        Me.mitDatabase.Index = 0
        Me.mitDatabase.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mitDatabaseOpen})
        Me.mitDatabase.Text = "Database"
        '
        'mitDatabaseOpen
        '
        Me.mitDatabaseOpen.Index = 0
        Me.mitDatabaseOpen.Text = "Open"
        '
        'mitImport
        '
        Me.mitImport.Index = 1
        Me.mitImport.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mitDVDProfiler, Me.mitOnlineTitles, Me.mitOfflineTitles})
        Me.mitImport.Text = "Import"
        '
        'mitDVDProfiler
        '
        Me.mitDVDProfiler.Index = 0
        Me.mitDVDProfiler.Text = "DVD Profiler XML"
        '
        'mitOnlineTitles
        '
        Me.mitOnlineTitles.Index = 1
        Me.mitOnlineTitles.Text = "Online Titles"
        '
        'mitOfflineTitles
        '
        Me.mitOfflineTitles.Index = 2
        Me.mitOfflineTitles.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mitTextFile, Me.mitTextDataProviderId})
        Me.mitOfflineTitles.Text = "Offline Titles"
        '
        'mitTextFile
        '
        Me.mitTextFile.Index = 0
        Me.mitTextFile.Text = "Text File - Title Name"
        '
        'mitTextDataProviderId
        '
        Me.mitTextDataProviderId.Index = 1
        Me.mitTextDataProviderId.Text = "Text File - Dataprovider ID"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 2
        Me.MenuItem5.Text = "-"
        '
        'mitExit
        '
        Me.mitExit.Index = 3
        Me.mitExit.Text = "Exit"
        '
        'mitConfigure
        '
        Me.mitConfigure.Index = 1
        Me.mitConfigure.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mitDVDChangers, Me.mitImageMounter})
        Me.mitConfigure.Text = "Configure"
        '
        'mitDVDChangers
        '
        Me.mitDVDChangers.Index = 0
        Me.mitDVDChangers.Text = "DVD Changers"
        '
        'mitImageMounter
        '
        Me.mitImageMounter.Index = 1
        Me.mitImageMounter.Text = "Daemon Tools Path"
        '
        'mitSupport
        '
        Me.mitSupport.Index = 2
        Me.mitSupport.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mitForum, Me.mitUpdates, Me.MenuItem6, Me.mitAbout})
        Me.mitSupport.Text = "Support"
        '
        'mitForum
        '
        Me.mitForum.Index = 0
        Me.mitForum.Text = "BelneBex Forum"
        '
        'mitUpdates
        '
        Me.mitUpdates.Index = 1
        Me.mitUpdates.Text = "Check For Updates"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 2
        Me.MenuItem6.Text = "-"
        '
        'mitAbout
        '
        Me.mitAbout.Index = 3
        Me.mitAbout.Text = "About"
        '
        'btnImportCover
        '
        Me.btnImportCover.BackColor = System.Drawing.Color.White
        Me.btnImportCover.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnImportCover.Location = New System.Drawing.Point(552, 24)
        Me.btnImportCover.Name = "btnImportCover"
        Me.btnImportCover.Size = New System.Drawing.Size(120, 23)
        Me.btnImportCover.TabIndex = 101
        Me.btnImportCover.Text = "Import Cover"
        '
        'OpenDatabaseFile
        '
        Me.OpenDatabaseFile.Filter = "BelneBex Database|*.mdb"
        Me.OpenDatabaseFile.Title = "Locate Database"
        '
        'lblDateFormat
        '
        Me.lblDateFormat.BackColor = System.Drawing.Color.Transparent
        Me.lblDateFormat.ForeColor = System.Drawing.Color.Black
        Me.lblDateFormat.Location = New System.Drawing.Point(208, 248)
        Me.lblDateFormat.Name = "lblDateFormat"
        Me.lblDateFormat.Size = New System.Drawing.Size(208, 15)
        Me.lblDateFormat.TabIndex = 103
        '
        'btnSeries
        '
        Me.btnSeries.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSeries.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSeries.Image = CType(resources.GetObject("btnSeries.Image"), System.Drawing.Image)
        Me.btnSeries.Location = New System.Drawing.Point(392, 272)
        Me.btnSeries.Name = "btnSeries"
        Me.btnSeries.Size = New System.Drawing.Size(24, 23)
        Me.btnSeries.TabIndex = 104
        '
        'lblSeries
        '
        Me.lblSeries.BackColor = System.Drawing.Color.Transparent
        Me.lblSeries.ForeColor = System.Drawing.Color.Black
        Me.lblSeries.Location = New System.Drawing.Point(288, 272)
        Me.lblSeries.Name = "lblSeries"
        Me.lblSeries.Size = New System.Drawing.Size(96, 23)
        Me.lblSeries.TabIndex = 105
        Me.lblSeries.Text = "Serie/Box set:"
        Me.lblSeries.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnGenres
        '
        Me.btnGenres.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnGenres.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGenres.Image = CType(resources.GetObject("btnGenres.Image"), System.Drawing.Image)
        Me.btnGenres.Location = New System.Drawing.Point(120, 272)
        Me.btnGenres.Name = "btnGenres"
        Me.btnGenres.Size = New System.Drawing.Size(24, 23)
        Me.btnGenres.TabIndex = 106
        '
        'lblCategories
        '
        Me.lblCategories.BackColor = System.Drawing.Color.Transparent
        Me.lblCategories.ForeColor = System.Drawing.Color.Black
        Me.lblCategories.Location = New System.Drawing.Point(152, 272)
        Me.lblCategories.Name = "lblCategories"
        Me.lblCategories.Size = New System.Drawing.Size(104, 23)
        Me.lblCategories.TabIndex = 107
        Me.lblCategories.Text = "Categories:"
        Me.lblCategories.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnCategories
        '
        Me.btnCategories.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCategories.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCategories.Image = CType(resources.GetObject("btnCategories.Image"), System.Drawing.Image)
        Me.btnCategories.Location = New System.Drawing.Point(256, 272)
        Me.btnCategories.Name = "btnCategories"
        Me.btnCategories.Size = New System.Drawing.Size(24, 23)
        Me.btnCategories.TabIndex = 108
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(8, 296)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 23)
        Me.Label1.TabIndex = 110
        Me.Label1.Text = "Discs:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnDiscs
        '
        Me.btnDiscs.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnDiscs.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDiscs.Image = CType(resources.GetObject("btnDiscs.Image"), System.Drawing.Image)
        Me.btnDiscs.Location = New System.Drawing.Point(120, 296)
        Me.btnDiscs.Name = "btnDiscs"
        Me.btnDiscs.Size = New System.Drawing.Size(24, 23)
        Me.btnDiscs.TabIndex = 109
        '
        'txtCollectionNumber
        '
        Me.txtCollectionNumber.Location = New System.Drawing.Point(120, 152)
        Me.txtCollectionNumber.Name = "txtCollectionNumber"
        Me.txtCollectionNumber.Size = New System.Drawing.Size(296, 20)
        Me.txtCollectionNumber.TabIndex = 112
        Me.txtCollectionNumber.Text = ""
        '
        'lblCollectionNumber
        '
        Me.lblCollectionNumber.BackColor = System.Drawing.Color.Transparent
        Me.lblCollectionNumber.ForeColor = System.Drawing.Color.Black
        Me.lblCollectionNumber.Location = New System.Drawing.Point(8, 152)
        Me.lblCollectionNumber.Name = "lblCollectionNumber"
        Me.lblCollectionNumber.Size = New System.Drawing.Size(112, 23)
        Me.lblCollectionNumber.TabIndex = 111
        Me.lblCollectionNumber.Text = "Collection Number:"
        Me.lblCollectionNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSearchResults
        '
        Me.lblSearchResults.BackColor = System.Drawing.Color.Transparent
        Me.lblSearchResults.ForeColor = System.Drawing.Color.Black
        Me.lblSearchResults.Location = New System.Drawing.Point(8, 48)
        Me.lblSearchResults.Name = "lblSearchResults"
        Me.lblSearchResults.Size = New System.Drawing.Size(408, 16)
        Me.lblSearchResults.TabIndex = 113
        Me.lblSearchResults.Text = "Search results:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(192, 16)
        Me.Label3.TabIndex = 0
        '
        'lblDataProvider
        '
        Me.lblDataProvider.BackColor = System.Drawing.Color.Transparent
        Me.lblDataProvider.ForeColor = System.Drawing.Color.Black
        Me.lblDataProvider.Location = New System.Drawing.Point(200, 8)
        Me.lblDataProvider.Name = "lblDataProvider"
        Me.lblDataProvider.Size = New System.Drawing.Size(216, 16)
        Me.lblDataProvider.TabIndex = 114
        Me.lblDataProvider.Text = "Data provider:"
        '
        'btnEditActors
        '
        Me.btnEditActors.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnEditActors.Location = New System.Drawing.Point(552, 448)
        Me.btnEditActors.Name = "btnEditActors"
        Me.btnEditActors.Size = New System.Drawing.Size(240, 23)
        Me.btnEditActors.TabIndex = 115
        Me.btnEditActors.Text = "Edit Actors"
        '
        'btnLocalTrailer
        '
        Me.btnLocalTrailer.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnLocalTrailer.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLocalTrailer.Image = CType(resources.GetObject("btnLocalTrailer.Image"), System.Drawing.Image)
        Me.btnLocalTrailer.Location = New System.Drawing.Point(392, 344)
        Me.btnLocalTrailer.Name = "btnLocalTrailer"
        Me.btnLocalTrailer.Size = New System.Drawing.Size(24, 23)
        Me.btnLocalTrailer.TabIndex = 116
        '
        'lblLocation
        '
        Me.lblLocation.BackColor = System.Drawing.Color.Transparent
        Me.lblLocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.75!)
        Me.lblLocation.ForeColor = System.Drawing.Color.Black
        Me.lblLocation.Location = New System.Drawing.Point(144, 296)
        Me.lblLocation.Name = "lblLocation"
        Me.lblLocation.Size = New System.Drawing.Size(264, 23)
        Me.lblLocation.TabIndex = 118
        Me.lblLocation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AddMovie
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(236, Byte), CType(240, Byte), CType(245, Byte))
        Me.ClientSize = New System.Drawing.Size(801, 558)
        Me.Controls.Add(Me.lblLocation)
        Me.Controls.Add(Me.btnLocalTrailer)
        Me.Controls.Add(Me.btnEditActors)
        Me.Controls.Add(Me.lblDataProvider)
        Me.Controls.Add(Me.lblSearchResults)
        Me.Controls.Add(Me.txtCollectionNumber)
        Me.Controls.Add(Me.txtMPAARatingCause)
        Me.Controls.Add(Me.txtLocalTrailer)
        Me.Controls.Add(Me.txtTagLine)
        Me.Controls.Add(Me.txtLocalTitle)
        Me.Controls.Add(Me.txtOriginalTitle)
        Me.Controls.Add(Me.txtProductionYear)
        Me.Controls.Add(Me.txtDVDRelease)
        Me.Controls.Add(Me.txtRating)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.txtRuntime)
        Me.Controls.Add(Me.txtDirector)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.lblCollectionNumber)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDiscs)
        Me.Controls.Add(Me.btnCategories)
        Me.Controls.Add(Me.lblCategories)
        Me.Controls.Add(Me.btnGenres)
        Me.Controls.Add(Me.lblSeries)
        Me.Controls.Add(Me.btnSeries)
        Me.Controls.Add(Me.lblDateFormat)
        Me.Controls.Add(Me.btnImportCover)
        Me.Controls.Add(Me.lblMPAARatingCause)
        Me.Controls.Add(Me.cmbMPAARating)
        Me.Controls.Add(Me.lblMPAARating)
        Me.Controls.Add(Me.lblTrailerUrl)
        Me.Controls.Add(Me.chkWatched)
        Me.Controls.Add(Me.lblTagLine)
        Me.Controls.Add(Me.btnCancelEdit)
        Me.Controls.Add(Me.btnDeleteTitle)
        Me.Controls.Add(Me.cmbMovies)
        Me.Controls.Add(Me.lblEdit)
        Me.Controls.Add(Me.lblSearch)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.lstResults)
        Me.Controls.Add(Me.btnAddTitle)
        Me.Controls.Add(Me.lblLocalTitle)
        Me.Controls.Add(Me.lblOriginalTitle)
        Me.Controls.Add(Me.lblProductionYear)
        Me.Controls.Add(Me.lblDVDRelease)
        Me.Controls.Add(Me.lblGenre)
        Me.Controls.Add(Me.lblRating)
        Me.Controls.Add(Me.btnSelectCover)
        Me.Controls.Add(Me.picCover)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblRuntime)
        Me.Controls.Add(Me.lblDirector)
        Me.Controls.Add(Me.lstActors)
        Me.Controls.Add(Me.lblActors)
        Me.Controls.Add(Me.cmbProvider)
        Me.ForeColor = System.Drawing.Color.Navy
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.Name = "AddMovie"
        Me.Text = "Manage Collection"
        Me.ResumeLayout(False)

    End Sub

End Class
