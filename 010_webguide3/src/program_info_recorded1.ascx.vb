' Shows the details of one recorded TV program in a user control and offers play, delete, stream
' and download buttons for it. A caller passes a recording id to showProgramDetails. That method
' fills the rec field through loadRec when needed, fills the labels, stores the id in each
' button's CommandArgument, and shows or hides the button tables depending on which files exist.
' Each click handler reloads rec if it is Nothing, finds the item again by the clicked button's
' CommandArgument, and then writes a playlist, deletes the item, or passes a file path to
' sendFile.aspx through Session.
Imports System.IO
Imports System.Net
Imports System.Configuration

Public Class program_info_recorded1
	Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "
	
	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		
	End Sub
	
	Private designerPlaceholderDeclaration As System.Object
	
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub
	
#End Region
	
	''' <summary>
	''' Recording list shared by every method here; it is an instance field, so it starts as Nothing
	''' on each request and is filled on first use by loadRec.
	''' </summary>
	Dim rec As ehiProxy.RecordingML
	
	''' <summary>
	''' Raised only after a delete, so the hosting page can refresh whatever lists the recordings.
	''' </summary>
	Public Event state_change()
	
	Protected WithEvents program_title As System.Web.UI.WebControls.Label
	Protected WithEvents program_description As System.Web.UI.WebControls.Label
	Protected WithEvents program_time As System.Web.UI.WebControls.Label
	Protected WithEvents program_genre As System.Web.UI.WebControls.Label
	Protected WithEvents program_rating As System.Web.UI.WebControls.Label
	Protected WithEvents program_rating_reasons As System.Web.UI.WebControls.Label
	Protected WithEvents credits As System.Web.UI.WebControls.Label
	Protected WithEvents error_text As System.Web.UI.WebControls.Label
	Protected WithEvents button_play As System.Web.UI.WebControls.LinkButton
	Protected WithEvents button_delete As System.Web.UI.WebControls.LinkButton
	Protected WithEvents imdb_link As System.Web.UI.HtmlControls.HtmlAnchor
	Protected WithEvents search As System.Web.UI.WebControls.HyperLink
	Protected WithEvents air_date As System.Web.UI.WebControls.Label
	Protected WithEvents save_cell As System.Web.UI.HtmlControls.HtmlTableCell
	Protected WithEvents Td1 As System.Web.UI.HtmlControls.HtmlTableCell
	Protected WithEvents button_stream As System.Web.UI.WebControls.LinkButton
	Protected WithEvents Td2 As System.Web.UI.HtmlControls.HtmlTableCell
	Protected WithEvents button_play_holder As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents button_stream_holder As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents button_delete_holder As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents button_download As System.Web.UI.WebControls.LinkButton
	Protected WithEvents button_download_holder As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents Td3 As System.Web.UI.HtmlControls.HtmlTableCell
	
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'Put user code to initialize the page here
		Me.button_delete.Attributes.Add("onclick", "if (!confirm('Do you really want to delete this show?')){return false;}")
		button_delete.Text = utility.GetString(Application, "recorded_program_info_delete_button")
		button_play.Text = utility.GetString(Application, "recorded_program_info_play_button")
		button_download.Text = utility.GetString(Application, "recorded_program_info_download_button")
		button_stream.Text = utility.GetString(Application, "recorded_program_info_stream_button")
		
		If Not (IsPostBack) Then
			Session("info_se") = Nothing
		End If
		
		error_text.Visible = False
		
	End Sub
	
	''' <summary>
	''' Gets the dispatcher through ResourceMgr's output parameter and asks it for the recording
	''' list, which is written into rec.
	''' </summary>
	Sub loadRec()
		Dim rdisp As ehiProxy.RecordingDispatcher
		Dim rmgr As New ehiProxy.ResourceMgr
		rmgr.GetRecordingDispatcher(rdisp)
		rdisp.GetRecordingML(rec, False)
		rdisp = Nothing
		rmgr = Nothing
	End Sub
	
	Sub showProgramDetails(ByVal id As String)
		Dim rsi As ehiProxy.IRecordingScheduleItem
		
		' A Nothing id also compares equal to "" in Visual Basic, so both empty cases leave the
		' control untouched.
		If id Is Nothing Or id = "" Then
			Exit Sub
		End If
		
		If rec Is Nothing Then
			loadRec()
		End If
		
		' This conversion sits outside the Try, so a non-numeric id throws to the caller; an
		' unknown id gives rsi Nothing, and the first member access then fails inside the Try.
		rsi = rec.RecordingScheduleItems.ItemWithID(CType(id, Integer))
		Button_play.CommandArgument = id
		button_delete.CommandArgument = id
		button_stream.CommandArgument = id
		button_download.CommandArgument = id
		
		program_description.Text = ""
		
		
		Try
			program_title.Text = Server.HtmlEncode(rsi.Title)
			
			Dim athing As String
			
			search.ToolTip = utility.GetString(Application, "recorded_program_info_search_tooltip")
			' Only the ampersand is escaped, so a title such as "Law & Order" stays one keyword
			' value; removing "modules/" makes the resolved link point outside that folder.
			athing = Page.ResolveUrl("epg_search.aspx?keyword=" + Replace(rsi.Title, "&", "%26"))
			athing = athing.Replace("modules/", "")
			search.NavigateUrl = athing
			
			Dim LocalTimeString As String
			program_description.Text = ""
			If rsi.EpisodeTitle <> "" Then
				' The episode title is wrapped in quotes and followed by two non-breaking spaces
				' before the description; only the program text is HTML-encoded.
				program_description.Text &= """" & Server.HtmlEncode(rsi.EpisodeTitle) & """&nbsp;&nbsp;"
			End If
			
			program_description.Text &= Server.HtmlEncode(rsi.Description)
			
			Try
			Catch ex As System.Exception
			End Try
			
			
			air_date.Text = ""
			program_time.Text = ""
			program_genre.Text = ""
			LocalTimeString = ""
			program_rating.Text = ""
			program_rating_reasons.Text = ""
			credits.Text = ""
			
			Dim item As String
			
			Try
				' Skips an unset air date, whose default DateTime value gives "1/1/0001" as a
				' short date in a month/day/year culture.
				If rsi.OriginalAir.ToShortDateString() <> "1/1/0001" Then
					air_date.Text += " (" + rsi.OriginalAir.ToShortDateString() + ")"
				End If
				' The weekday and date are shown only for shows that didn't air today. For
				' example: "Tue, Mar 5&nbsp;&nbsp;9:00 PM - 10:00 PM (KXYZ 4)".
				If rsi.StartTime.ToLocalTime().ToShortDateString() <> Now.ToShortDateString Then
					program_time.Text = Format(rsi.StartTime.ToLocalTime(), "ddd, MMM d") & "&nbsp;&nbsp;"
				End If
				program_time.Text &= rsi.StartTime.ToLocalTime.ToShortTimeString() + " - " + rsi.EndTime.ToLocalTime.ToShortTimeString() + " (" + Server.HtmlEncode(rsi.CallSign) + " " + CStr(rsi.ChannelNum) + ")"
				
				Dim charindex As Integer
				charindex = 0
				
				' Genre entries are joined with no separator. The replacements below turn commas
				' into slashes and semicolons into ", ", then trim the trailing separator:
				' "Drama,Crime;" and "Movie;" become "Drama/Crime, Movie".
				For Each item In rsi.Genre
					If Not (item Is Nothing) Then
						program_genre.Text = program_genre.Text & item
					End If
				Next
				
				program_genre.Text = program_genre.Text.Replace(",", "/")
				program_genre.Text = program_genre.Text.Replace(";", ", ")
				program_genre.Text = program_genre.Text.TrimEnd(",", " ")
				program_genre.Text = Server.HtmlEncode(program_genre.Text)
				
				For Each item In rsi.RatingLevel
					If item <> "" Then
						program_rating.Text = program_rating.Text & item
					End If
				Next
				' Strips trailing slashes, commas and spaces left over from joining the rating
				' pieces.
				program_rating.Text = program_rating.Text.TrimEnd("/", "", ",", " ")
				program_rating.Text = Server.HtmlEncode(program_rating.Text)
				
				For Each item In rsi.RatingReason
					If Not (item Is Nothing) Then
						program_rating_reasons.Text = program_rating_reasons.Text & item
					End If
				Next
				program_rating_reasons.Text = program_rating_reasons.Text.TrimEnd("/", "", ",", " ")
				program_rating_reasons.Text = Server.HtmlEncode(program_rating_reasons.Text)
				' Parentheses are added only when reasons exist, so no empty "()" is shown.
				If program_rating_reasons.Text <> "" Then
					program_rating_reasons.Text = "(" & program_rating_reasons.Text & ")"
				End If
				
				' Each credit gets a trailing slash, and the last one is trimmed: "A" and "B" give
				' "A/B".
				For Each item In rsi.Credits
					credits.Text = credits.Text & item & "/"
				Next
				credits.Text = credits.Text.TrimEnd("/")
				credits.Text = Server.HtmlEncode(credits.Text)
				
				Catch ex As Exception
				' A formatting failure is written as an HTML comment, so the title, description
				' and buttons still render; fields reached before the failure keep what was
				' written to them.
				Response.Write("<!-- Error: " + ex.ToString() + " -->")
			End Try
			
			' Streaming is offered only when a .wmv or .avi file sits beside the recording; the
			' text comparison ignores case, so "show.DVR-MS" is checked as "show.wmv".
			If File.Exists(Replace(rsi.FileName, ".dvr-ms", ".wmv", Compare:=CompareMethod.Text)) = True Then
				button_stream_holder.Visible = True
			ElseIf File.Exists(Replace(rsi.FileName, ".dvr-ms", ".avi", Compare:=CompareMethod.Text)) = True Then
				button_stream_holder.Visible = True
			Else
				button_stream_holder.Visible = False
			End If
			
			
			' A UNC recording path allows play but hides delete. For a local path, both buttons
			' appear only if the file can be reached through this host's configured recorded-TV
			' share.
			If rsi.FileName.StartsWith("\\") = True Then
				button_play_holder.Visible = True
				button_delete_holder.Visible = False
			Else
				If File.Exists("\\" + Dns.GetHostName() + "\" + ConfigurationSettings.AppSettings("recorded_tv_share") + "\" + Path.GetFileName(rsi.FileName)) Then
					button_play_holder.Visible = True
					button_delete_holder.Visible = True
				Else
					button_delete_holder.Visible = False
					button_play_holder.Visible = False
				End If
			End If
			
			' Reached only when nothing above threw, so a failed lookup does not make the control
			' visible.
			Me.Visible = True
		Catch ex As Exception
			Response.Write("<!-- Error: " + ex.ToString() + " -->")
		End Try
	End Sub
	
	Private Sub button_play_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_play.Click
		If rec Is Nothing Then
			loadRec()
		End If
		Dim rsi As ehiProxy.IRecordingScheduleItem
		' The id comes from the CommandArgument that showProgramDetails stored on the button.
		rsi = rec.RecordingScheduleItems.ItemWithID(CType(CType(sender, System.Web.UI.WebControls.LinkButton).CommandArgument, Integer))
		If Not (rsi Is Nothing) Then
			If rsi.FileName <> "" Then
				' Sends an ASX playlist as a downloaded WebGuide.asx whose single entry points at
				' the recording's network path.
				Response.AddHeader("Content-Disposition", "attachment; filename=WebGuide.asx")
				Response.Write("<ASX version = ""3.0"">")
				Response.Write("<ENTRY>")
				Response.Write("<TITLE>MCE WebGuide</TITLE>")
				Response.Write("<AUTHOR>MCE WebGuide</AUTHOR>")
				
				Dim playfile As String
				' Any path containing "\\" is used as it is; otherwise the path is rebuilt on this
				' host's recorded-TV share, as in showProgramDetails.
				If InStr(rsi.FileName, "\\") > 0 Then
					playfile = rsi.FileName
				Else
					playfile = "\\" + Dns.GetHostName() + "\" + ConfigurationSettings.AppSettings("recorded_tv_share") + "\" + Path.GetFileName(rsi.FileName)
				End If
				
				Response.Write("<REF HREF = """ + playfile + """ />")
				Response.Write("</ENTRY>")
				Response.Write("</ASX>")
				
				' Ends the response so only the playlist is sent, not the rest of the page.
				Response.End()
			End If
		End If
	End Sub
	
	Private Sub button_delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_delete.Click
		If rec Is Nothing Then
			loadRec()
		End If
		Dim rsi As ehiProxy.IRecordingScheduleItem
		rsi = rec.RecordingScheduleItems.ItemWithID(CType(CType(sender, System.Web.UI.WebControls.LinkButton).CommandArgument, Integer))
		rec.Recycler.UserDelete(rsi)
		RaiseEvent state_change()
		program_title.Text = ""
		' The item is gone, so the control hides itself.
		Me.Visible = False
	End Sub
	
	Private Sub button_stream_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_stream.Click
		Dim rsi As ehiProxy.IRecordingScheduleItem
		If rec Is Nothing Then
			loadRec()
		End If
		
		rsi = rec.RecordingScheduleItems.ItemWithID(CType(CType(sender, System.Web.UI.WebControls.LinkButton).CommandArgument, Integer))
		If Not (rsi Is Nothing) Then
			If rsi.FileName <> "" Then
				
				
				' Prefers the .wmv copy over the .avi one, the same order used to decide whether
				' the stream button is visible.
				If File.Exists(Replace(rsi.FileName, ".dvr-ms", ".wmv", Compare:=CompareMethod.Text)) = True Then
					Session("playfile") = Replace(rsi.FileName, ".dvr-ms", ".wmv", Compare:=CompareMethod.Text)
				ElseIf File.Exists(Replace(rsi.FileName, ".dvr-ms", ".avi", Compare:=CompareMethod.Text)) = True Then
					Session("playfile") = Replace(rsi.FileName, ".dvr-ms", ".avi", Compare:=CompareMethod.Text)
				End If
				
				' The stream flag set to True, versus False in the download handler, is the only
				' thing that tells sendFile.aspx which of the two requests this is.
				Session("stream") = True
				Response.Redirect("sendFile.aspx")
				
			End If
		End If
	End Sub
	
	Private Sub button_download_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles button_download.Click
		If rec Is Nothing Then
			loadRec()
		End If
		
		Dim rsi As ehiProxy.IRecordingScheduleItem
		rsi = rec.RecordingScheduleItems.ItemWithID(CType(CType(sender, System.Web.UI.WebControls.LinkButton).CommandArgument, Integer))
		If Not (rsi Is Nothing) Then
			If rsi.FileName <> "" Then
				
				' Downloads hand over the recording file itself rather than a .wmv or .avi copy.
				Session("playfile") = rsi.FileName
				Session("stream") = False
				
				Response.Redirect("sendFile.aspx")
				
			End If
		End If
	End Sub
End Class
