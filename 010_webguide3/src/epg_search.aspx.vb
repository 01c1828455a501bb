Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data
Imports System.Drawing
Imports System.Text
Imports System.IO
Imports System.Linq
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Ehome
Imports Microsoft.Ehome.Epg
Imports ehiProxy
''' <summary>
''' Each request gets a fresh instance of this page, so fields such as rec and didSearch start over
''' on every request, while the keyword, search mode and genre id carry across postbacks in
''' ViewState.
''' </summary>
Public Class epg_search
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Recording schedule filled by loadRec the first time doSearch needs it; doSearch looks up
    ''' each result airing in it to pick a status icon. If loadRec fails it stays Nothing, and every
    ''' lookup then throws inside its own Try, so no airing gets an icon.
    ''' </summary>
    Dim rec As ehiProxy.RecordingML
#Region " Web Form Designer Generated Code "

    Protected WithEvents sort_order As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents group_by As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents search_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents info_row As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents category_panel As System.Web.UI.WebControls.Panel
    Protected WithEvents search_panel As System.Web.UI.WebControls.Panel
    Protected WithEvents category_list As System.Web.UI.WebControls.DataList
    Protected WithEvents title_search As System.Web.UI.WebControls.CheckBox
    Protected WithEvents found_count As System.Web.UI.WebControls.Label
    Protected WithEvents reload As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents program_info1 As program_info
    Protected WithEvents keyword As System.Web.UI.WebControls.TextBox
    Protected WithEvents grid As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents category_label As System.Web.UI.WebControls.Label
    Protected WithEvents category_back_button As System.Web.UI.WebControls.LinkButton

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object
    Protected WithEvents form2 As System.Web.UI.HtmlControls.HtmlForm

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Private querydone As Boolean = False
    Dim qq As ehiProxy.IGuideQuery
    ''' <summary>
    ''' Set by doSearch so the search runs at most once per request unless forced. The button click,
    ''' the keyword text change, a group_by change and a subcategory command can all fire in one
    ''' postback, and each doSearch run appends rows to items_placeholder.
    ''' </summary>
    Dim didSearch As Boolean = False

    Protected WithEvents items_placeholder As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents exact_match As System.Web.UI.WebControls.CheckBox
    Protected WithEvents search_panel_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents category_panel_button As System.Web.UI.WebControls.LinkButton
    Protected WithEvents subcategory_list As System.Web.UI.WebControls.DataList

    ''' <summary>
    ''' Order of work: the password check comes first, then smart navigation, then localized labels
    ''' and client scripts. On the first request it also sets the initial panels, runs any keyword
    ''' passed in the query string, and binds the top-level categories.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A redirect happens only when all three hold: the session is not logged in, the client
        ' address is not excluded, and a non-empty password is configured. StrComp treats a
        ' missing setting (Nothing) as an empty string, so leaving the password out turns the
        ' check off.
        If Session("logged_in") <> 1 And Not isExcludedAddress(Request.UserHostAddress) And Not StrComp(ConfigurationSettings.AppSettings("password"), "") = 0 Then
            SmartNavigation = False
            ' Response.Redirect ends the response by default, so none of the code below runs for
            ' an unauthenticated request.
            Response.Redirect("password.aspx")
        End If

        ' Smart navigation is on only when the setting is exactly the string "true"; any other
        ' value or a missing setting turns it off.
        If StrComp(ConfigurationSettings.AppSettings("use_smart_nav"), "true") = 0 Then
            SmartNavigation = True
        Else
            SmartNavigation = False
        End If

        Me.search_panel_button.Text = Utility.GetString(Application, "search_keyword_button")
        Me.category_panel_button.Text = Utility.GetString(Application, "search_categories_button")
        Me.title_search.Text = Utility.GetString(Application, "search_titles_only")
        Me.exact_match.Text = Utility.GetString(Application, "search_exact_match")

        ' Assumes group_by has at least two items, the first being the title grouping. doSearch
        ' tests SelectedValue against "title" to choose both the sort and the genre query flag.
        Me.group_by.Items(0).Text = Utility.GetString(Application, "search_group_by_title")
        Me.group_by.Items(1).Text = Utility.GetString(Application, "search_group_by_date")


        ' Client-side placeholder behaviour: an empty box gets the text 'Keyword' back on blur,
        ' and that text is cleared on focus. fnToggle is a script on the page.
        Me.keyword.Attributes.Add("onblur", "if (value == '') {value = 'Keyword'};fnToggle(this);")
        Me.keyword.Attributes.Add("onfocus", "if (value == 'Keyword') {value =''};fnToggle(this);")
        Me.keyword.Style.Add("filter", "progid:DXImageTransform.Microsoft.Fade(  duration=.5)")

        If Me.IsPostBack Then
            If search_panel.Visible Then
            End If
        Else
            ' First visit: show the top-level category list and the keyword panel.
            ' toggleSearchPanel also hides found_count until a search fills it.
            toggleCategoryList(True)
            toggleSearchPanel(True)
            ' A keyword in the query string starts a title-only, exact-match search at once.
            ' search_mode is not set here, so ViewState("search_mode") is Nothing, the genre
            ' branch in doSearch is not taken, and the keyword branch runs.
            If Not StrComp(Request.Item("keyword"), "") = 0 Then
                Me.keyword.Text = Request.Item("keyword")
                Me.title_search.Checked = True
                Me.exact_match.Checked = True
                ' doSearch reads the keyword from ViewState rather than from the text box, so it
                ' must be stored before the call. Later reruns, such as a group_by change or a
                ' reload, reuse it.
                ViewState("keyword") = Me.keyword.Text
                doSearch()
            End If

            ' Categories are bound only on the first request; postbacks do not rebind
            ' category_list here.
            populateCategories()

        End If
        ' Both the search link and any form submit show the client-side wait_div while the server
        ' works.
        Me.search_button.Attributes.Add("onclick", "wait_div.style.display='block';")
        Page.RegisterOnSubmitStatement("wait_div", "document.all.wait_div.style.display='block';")
    End Sub
    ''' <summary>
    ''' Points the process working directory at an "ehome" folder beside the folder
    ''' utility.GetFolderPath returns. If that is C:\WINDOWS\system32, the result is
    ''' C:\WINDOWS\ehome. Only then does it call Guide.Initialize and read Guide.CurrentEPG. The
    ''' same sequence is repeated in getGenre, doSearch and both category handlers. CurrentDirectory
    ''' is process-wide, not per request. Errors are written as an HTML comment so the rest of the
    ''' page still renders.
    ''' </summary>
    Private Sub populateCategories()
        System.Environment.CurrentDirectory = (New System.IO.DirectoryInfo(utility.GetFolderPath _
            (System.Environment.SpecialFolder.System))).Parent.FullName & "\ehome"
        Guide.Initialize()
        Dim guidedata As New Ehepgdat
        Dim ehepg As Guide = CType(Guide.CurrentEPG, Guide)
        Dim genre As ehiProxy.Genre
        Dim subgenre As ehiProxy.Genre
        Try
            ' Only top-level genres are bound here; subgenres are bound later by
            ' category_list_ItemCommand when one is picked.
            category_list.DataSource = ehepg.Genres
            category_list.DataBind()
            For Each genre In ehepg.Genres
            Next
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")

        End Try
    End Sub
    ''' <summary>
    ''' Fills the rec field by asking a ResourceMgrClass for a RecordingDispatcher and then having
    ''' the dispatcher return the recording ML. On any exception the error goes into an HTML comment
    ''' and rec keeps its previous value.
    ''' </summary>
    Public Sub loadRec()
        Dim recDis As ehiProxy.RecordingDispatcher
        Try
            Dim rr As New ehiProxy.ResourceMgrClass
            rr.GetRecordingDispatcher(recDis)
            recDis.GetRecordingML(rec, False)
            recDis = Nothing
            rr = Nothing
        Catch ex As Exception
            Response.Write("<!-- Error: " & ex.ToString & " -->")
        End Try
    End Sub

    ''' <summary>
    ''' Searches only the second level (subgenres of each top-level genre) and returns the first one
    ''' whose Id matches. A top-level genre id or an unknown id falls through to NullVal, which is
    ''' never assigned, so the result is Nothing.
    ''' </summary>
    Public Function getGenre(ByVal id As Integer) As ehiProxy.Genre
        System.Environment.CurrentDirectory = (New System.IO.DirectoryInfo(utility.GetFolderPath _
            (System.Environment.SpecialFolder.System))).Parent.FullName & "\ehome"
        Guide.Initialize()
        Dim guidedata As New Ehepgdat
        Dim ehepg As Guide = CType(Guide.CurrentEPG, Guide)
        Dim genre, subgenre, NullVal As ehiProxy.Genre
        For Each genre In ehepg.Genres
            For Each subgenre In genre.SubGenres
                If subgenre.Id = id Then
                    Return subgenre
                End If
            Next
        Next
        Return NullVal
    End Function
    ''' <summary>
    ''' Builds the result table in items_placeholder. The query comes from ViewState("search_mode"):
    ''' 2 means a genre query using ViewState("genre_id"), and anything else means a keyword query
    ''' using ViewState("keyword"). Each enumerated KeywordGroup adds a header row when its title
    ''' changes, then one row per schedule entry. found_count ends up as the number of entries plus
    ''' a localized suffix.
    ''' </summary>
    Public Sub doSearch(Optional ByVal force As Boolean = False)
        ' force is passed only by reload_ServerChange, so a reload always reruns even after
        ' another handler has already searched.
        If didSearch And Not force Then
            Exit Sub
        End If
        Dim qr As ehiProxy.IQueryEnumerator
        Dim query As String = ""
        didSearch = True
        Trace.Write("1")
        System.Environment.CurrentDirectory = (New System.IO.DirectoryInfo(utility.GetFolderPath _
            (System.Environment.SpecialFolder.System))).Parent.FullName & "\ehome"
        Guide.Initialize()
        Dim guidedata As New Ehepgdat
        Dim ehepg As Guide = CType(Guide.CurrentEPG, Guide)
        Trace.Write("2")

        ' A missing mode (Nothing) does not equal 2, so the keyword branch is the default.
        If ViewState("search_mode") = 2 Then
            ' The second argument is True when the title grouping is selected.
            qr = ehepg.RunGenreQuery(getGenre(ViewState("genre_id")), Me.group_by.SelectedValue = "title")
        Else
            query = ViewState("keyword")
            ' The title-only box chooses between query type 5 and 255. The exact_match box is
            ' passed straight through, and the other arguments are fixed.
            If Me.title_search.Checked Then
                qr = ehepg.RunQuery(CType(5, ehiProxy.GUIDE_QUERY_TYPE), query, Nothing, Me.exact_match.Checked, True, False)
            Else
                qr = ehepg.RunQuery(CType(255, ehiProxy.GUIDE_QUERY_TYPE), query, Nothing, Me.exact_match.Checked, True, False)
            End If
        End If
        Trace.Write("3")
        If Not qr Is Nothing Then
            Dim prevTitle As String = ""
            Try
                Dim KG As Query.KeywordGroup
                Dim found As Integer = 0
                ' Loaded once per request, and only when a query actually returned an enumerator.
                If rec Is Nothing Then
                    loadRec()
                End If

                While qr.MoveNext
                    Dim lblNewKey As New Label
                    ' A group that is not a Query.KeywordGroup throws here. The outer Catch then
                    ' abandons all remaining rows and skips setting found_count.
                    KG = CType(qr.Current, Query.KeywordGroup)

                    lblNewKey.Text = HttpUtility.HtmlEncode(KG.Title)

                    ' The header compares HTML-encoded titles, so only consecutive groups are
                    ' merged. For groups "News", "News", "Sports", two headers are written; for
                    ' "News", "Sports", "News", three are written.
                    If Not lblNewKey.Text = prevTitle Then
                        items_placeholder.Controls.Add(New LiteralControl("<tr><td colspan=3 style=""font-size: 6pt;"">&nbsp;&nbsp;</td></tr>"))
                        items_placeholder.Controls.Add(New LiteralControl("" & Chr(13) & Chr(10) & "<tr class=""search_header""><td colspan=2 >"))
                        items_placeholder.Controls.Add(lblNewKey)
                        items_placeholder.Controls.Add(New LiteralControl("</td></tr>"))
                        prevTitle = lblNewKey.Text
                    End If
                    Dim pdcc As New programDateCompareClass
                    Dim ptcc As New programTitleCompareClass
                    ' The title grouping orders entries by episode title, then start time;
                    ' otherwise they are ordered by start time alone.
                    If Me.group_by.SelectedValue = "title" Then
                        Array.Sort(KG.AllScheduleEntries, ptcc)
                    Else
                        Array.Sort(KG.AllScheduleEntries, pdcc)
                    End If

                    Trace.Write("3.1")
                    For Each SE As ehiProxy.ScheduleEntry In KG.AllScheduleEntries
                        Trace.Write("3.1.1")
                        ' Counts airings, not groups, so one group with three schedule entries
                        ' adds 3.
                        found += 1
                        Dim lblEpi As New HyperLink
                        lblEpi.NavigateUrl = "javascript:;"

                        Try
                            ' getInfo is a client script that receives the schedule entry id. If
                            ' building the attribute fails, the link is left without a click
                            ' handler.
                            lblEpi.Attributes.Add("onclick", "getInfo('" & SE.Id & "');")
                        Catch ex As Exception

                        End Try
                        Trace.Write("3.1.2")
                        If Not StrComp(SE.Program.EpisodeTitle, "") = 0 Then
                            ' HyperLink.Text is written out as HTML, so the episode title and
                            ' description are encoded here. An episode "Pilot" with description
                            ' "Intro" becomes a quoted Pilot, two non-breaking spaces, then Intro.
                            lblEpi.Text = """" & HttpUtility.HtmlEncode(SE.Program.EpisodeTitle) & """&nbsp;&nbsp;"
                        End If
                        If Not StrComp(SE.Program.Description, "") = 0 Then
                            lblEpi.Text &= HttpUtility.HtmlEncode(SE.Program.Description)
                        End If
                        Trace.Write("3.1.3")
                        ' With neither an episode title nor a description, the link shows the
                        ' localized unknown-episode string instead of being empty.
                        If StrComp(lblEpi.Text, "") = 0 Then
                            lblEpi.Text = Utility.GetString(Application, "global_unknown_episode")
                        End If

                        Dim rscheduleItem As ehiProxy.IRecordingScheduleItem = Nothing
                        Dim scheduleStr As String = ""
                        Try
                            ' No matching schedule item, or a rec that is Nothing, raises an
                            ' exception that is swallowed. rscheduleItem then stays Nothing and no
                            ' icon is drawn.
                            rscheduleItem = rec.RecordingScheduleItems.ItemWithScheduleEntry(SE.Id)
                        Catch ex As Exception

                        End Try
                        If Not rscheduleItem Is Nothing Then
                            ' State 512 gets a warning icon whose tooltip lists each conflicting
                            ' item: title, quoted episode title if any, then a time range. The
                            ' start time is moved back by HardPrePadding seconds and the end time
                            ' by HardPostPadding seconds, so a 60-second pre-padding shows a start
                            ' one minute earlier. A failure partway through keeps the entries
                            ' listed so far.
                            If rscheduleItem.State = 512 Then
                                Dim RSIitem As ehiProxy.IRecordingScheduleItem
                                Dim conflictString As String = ""
                                Try
                                    For Each RSIitem In rscheduleItem.Conflicts
                                        conflictString &= Chr(13) & Chr(10) & RSIitem.Title & " - "
                                        If Not StrComp(RSIitem.EpisodeTitle, "") = 0 Then
                                            conflictString &= """" & RSIitem.EpisodeTitle & """ "
                                        End If
                                        conflictString &= Chr(13) & Chr(10) & Format(RSIitem.StartTime.ToLocalTime.AddSeconds(-RSIitem.HardPrePadding), "ddd, MMM d  h:mm tt") & " - " & Format(RSIitem.EndTime.ToLocalTime.AddSeconds(-RSIitem.HardPostPadding), "h:mm tt") & " (" & RSIitem.CallSign & " " & RSIitem.ChannelNum & ")"

                                    Next
                                Catch ex As Exception

                                End Try
                                ' The tooltip is HTML-encoded and its apostrophes turned into
                                ' &#39;, because the title attribute is delimited by single quotes
                                ' and an apostrophe would end it early. The xxxxx placeholder is
                                ' then replaced by an image name: the single variant for manual or
                                ' one-time requests, the series variant otherwise.
                                scheduleStr = "<img src='images/xxxxx.gif' align=middle title='Schedule conflicts with:" & HttpUtility.HtmlEncode(conflictString).Replace("'", "&#39;") & "'>"
                                If recording_utils.isManualRequest(rscheduleItem.RecordingRequest) Or recording_utils.isOneTimeRequest(rscheduleItem.RecordingRequest) Then
                                    scheduleStr = scheduleStr.Replace("xxxxx", "warning_single")
                                Else
                                    scheduleStr = scheduleStr.Replace("xxxxx", "warning_series")
                                End If
                            ElseIf rscheduleItem.State = CType(1, ehiProxy.DVRSTATE) Or rscheduleItem.State = CType(16, ehiProxy.DVRSTATE) Then
                                scheduleStr = "<img src='images/xxxxx.gif'>"
                                If recording_utils.isManualRequest(rscheduleItem.RecordingRequest) Or recording_utils.isOneTimeRequest(rscheduleItem.RecordingRequest) Then
                                    scheduleStr = scheduleStr.Replace("xxxxx", "recordsingle")
                                Else
                                    scheduleStr = scheduleStr.Replace("xxxxx", "recordseries")
                                End If
                            ElseIf rscheduleItem.State = 4096 Then
                                scheduleStr = "<img src='images/xxxxx.gif' title='Another airing was already recorded.'>"
                                If recording_utils.isManualRequest(rscheduleItem.RecordingRequest) Or recording_utils.isOneTimeRequest(rscheduleItem.RecordingRequest) Then
                                    scheduleStr = scheduleStr.Replace("xxxxx", "recordsingle_skip")
                                Else
                                    scheduleStr = scheduleStr.Replace("xxxxx", "recordseries_skip")
                                End If
                            End If
                        End If
                        Trace.Write("3.2")
                        Dim DateStr As String
                        Try
                            ' Airings on today's local date show only the time; other days use the
                            ' localized day/date format. If this throws, DateStr stays Nothing,
                            ' which concatenates as an empty string, leaving an empty date cell.
                            If SE.StartTime.ToLocalTime.ToShortDateString = Now.ToShortDateString Then
                                DateStr = SE.StartTime.ToLocalTime.ToShortTimeString
                            Else
                                DateStr = Format(SE.StartTime.ToLocalTime, Utility.GetString(Application, "global_day_date_short"))
                            End If
                        Catch ex As Exception

                        End Try
                        Dim HoverText As String = ""
                        Try
                            ' Row tooltip: the full start date and time, the short end time and
                            ' the channel call sign. Any failure, such as a missing channel
                            ' service, leaves the tooltip empty.
                            HoverText = Format(SE.StartTime.ToLocalTime, "f") & " - " & Format(SE.EndTime.ToLocalTime, "t") & " (" & SE.Channel.PrimaryService.CallSign & ")"
                        Catch ex As Exception

                        End Try
                        ' Each airing row has two cells: the link at 80% width, and the
                        ' right-aligned status icon plus date. Literal HTML is interleaved with
                        ' the server controls so the controls render in place.
                        items_placeholder.Controls.Add(New LiteralControl("<tr title=""" & HttpUtility.HtmlEncode(HoverText) & """><td width=80% class=""search_row"">"))
                        items_placeholder.Controls.Add(lblEpi)
                        items_placeholder.Controls.Add(New LiteralControl("</td><td   class=""search_row"" width=15% nowrap align=right style=""cursor:default"">"))
                        If Not StrComp(scheduleStr, "") = 0 Then
                            items_placeholder.Controls.Add(New LiteralControl(scheduleStr & "&nbsp;"))
                        End If
                        items_placeholder.Controls.Add(New LiteralControl(DateStr & "</td></tr>"))

                        Trace.Write("3.3")
                    Next

                End While

                ' Reached only when every group enumerated without an exception; an empty
                ' enumeration sets 0.
                found_count.Text = found

            Catch ex As Exception
                Response.Write("<!-- Error: " & ex.ToString & " -->")
            End Try
        Else
            ' No enumerator at all, for example a genre query given a Nothing genre that returned
            ' nothing, also reports 0.
            found_count.Text = 0
        End If
        Trace.Write("4")
        For Each li As ListItem In Me.group_by.Items
            li.Attributes.Add("onsubmit", "wait_div.style.display='block';")
        Next

        ' Appends to whatever the count holds, so 12 becomes "12" followed by a space and the
        ' localized found-suffix. found_count is made visible even when the search failed.
        found_count.Text &= " " & Utility.GetString(Application, "search_programs_found")
        found_count.Visible = True

    End Sub

    ''' <summary>
    ''' Stores the typed keyword and switches to keyword mode before searching. It also clears
    ''' Session("info_se"). If keyword_TextChanged also fires in this postback, the didSearch guard
    ''' keeps the table from being built twice.
    ''' </summary>
    Private Sub search_button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles search_button.Click
        ViewState("keyword") = Me.keyword.Text
        ViewState("search_mode") = 1
        Session("info_se") = Nothing
        doSearch()
    End Sub
    ''' <summary>
    ''' Same steps as search_button_Click, so a changed keyword searches even when the form is
    ''' submitted some other way.
    ''' </summary>
    Private Sub keyword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles keyword.TextChanged
        ViewState("keyword") = Me.keyword.Text
        ViewState("search_mode") = 1
        Session("info_se") = Nothing
        doSearch()
    End Sub
    Protected Overrides Function OnBubbleEvent(ByVal source As Object, ByVal args As System.EventArgs) As Boolean
        MyBase.OnBubbleEvent(source, args)
        If CType(source, Object).GetType.ToString = "System.Web.UI.WebControls.LinkButton" Then
            Dim lb As LinkButton = CType(source, LinkButton)
            If StrComp(lb.CommandName, "program") = 0 And Not StrComp(lb.CommandArgument, "") = 0 Then

            End If
        End If
    End Function

    ''' <summary>
    ''' Shows the subgenres of the top-level genre whose Id matches the command argument, with its
    ''' name as the label. The list switches to the subcategory view even when no genre matches, in
    ''' which case the label and subcategory list keep their previous contents.
    ''' </summary>
    Private Sub category_list_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles category_list.ItemCommand
        System.Environment.CurrentDirectory = (New System.IO.DirectoryInfo(utility.GetFolderPath _
            (System.Environment.SpecialFolder.System))).Parent.FullName & "\ehome"
        Guide.Initialize()
        Dim guidedata As New Ehepgdat
        Dim ehepg As Guide = CType(Guide.CurrentEPG, Guide)
        Dim genre As ehiProxy.Genre
        For Each genre In ehepg.Genres
            If genre.Id = e.CommandArgument Then
                category_label.Text = genre.Name
                Me.subcategory_list.DataSource = genre.SubGenres
                Me.subcategory_list.DataBind()
            End If
        Next
        toggleCategoryList(False)
    End Sub

    ''' <summary>
    ''' Runs a genre search for the chosen subgenre. The id and mode go into ViewState, so later
    ''' group_by changes or reloads repeat this genre query. An id found under several genres calls
    ''' doSearch again, but didSearch stops a second run; an unknown id does nothing.
    ''' </summary>
    Private Sub subcategory_list_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles subcategory_list.ItemCommand
        System.Environment.CurrentDirectory = (New System.IO.DirectoryInfo(utility.GetFolderPath _
           (System.Environment.SpecialFolder.System))).Parent.FullName & "\ehome"
        Guide.Initialize()
        Dim guidedata As New Ehepgdat
        Dim ehepg As Guide = CType(Guide.CurrentEPG, Guide)

        Dim subgenre As ehiProxy.Genre
        Dim genre As ehiProxy.Genre
        For Each genre In ehepg.Genres
            For Each subgenre In genre.SubGenres
                If subgenre.Id = e.CommandArgument Then
                    ViewState("genre_id") = e.CommandArgument
                    ViewState("search_mode") = 2
                    Me.doSearch()
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Late-bound call on sender, so it works for any control exposing an Attributes collection and
    ''' fails at run time for any other object.
    ''' </summary>
    Public Sub setClickEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        sender.Attributes.Add("onclick", "wait_div.style.display='block';")
    End Sub
    ''' <summary>
    ''' True shows only the top-level category list; False hides it and shows the back button, the
    ''' subcategory list and the category label.
    ''' </summary>
    Private Function toggleCategoryList(ByVal show As Boolean)
        category_list.Visible = show
        category_back_button.Visible = Not show
        subcategory_list.Visible = Not show
        category_label.Visible = Not show
    End Function
    ''' <summary>
    ''' Switches between the keyword panel and the category panel and hides any previous result
    ''' count. The active tab button is drawn white and the inactive one dark gray.
    ''' </summary>
    Private Function toggleSearchPanel(ByVal show As Boolean)
        found_count.Visible = False
        category_panel.Visible = Not show
        search_panel.Visible = show

        If show Then
            category_panel_button.ForeColor = Color.DarkGray
            category_panel_button.BorderColor = Color.DarkGray
            search_panel_button.ForeColor = Color.White
            search_panel_button.BorderColor = Color.White
        Else
            category_panel_button.ForeColor = Color.White
            category_panel_button.BorderColor = Color.White
            search_panel_button.ForeColor = Color.DarkGray
            search_panel_button.BorderColor = Color.DarkGray
        End If
    End Function
    ''' <summary>
    ''' ServerChange fires when the posted hidden value differs from the stored one. Resetting it to
    ''' 0 lets the next non-zero value set on the client raise the event again. force makes the
    ''' search rerun even if it already ran this request.
    ''' </summary>
    Private Sub reload_ServerChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles reload.ServerChange
        reload.Value = 0
        doSearch(True)
    End Sub

    Private Sub category_panel_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles category_panel_button.Click
        toggleSearchPanel(False)
    End Sub

    Private Sub search_panel_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles search_panel_button.Click
        toggleSearchPanel(True)
    End Sub

    Private Sub category_back_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles category_back_button.Click
        toggleCategoryList(True)
    End Sub

    ''' <summary>
    ''' Reruns the current search, keyword or genre, with the new grouping and sort.
    ''' </summary>
    Private Sub group_by_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles group_by.SelectedIndexChanged
        doSearch()
    End Sub
    ''' <summary>
    ''' Orders schedule entries by StartTime through late-bound member access, so it accepts any
    ''' objects that have that member. Any exception, such as a missing member, returns -1, treating
    ''' x as earlier than y.
    ''' </summary>
    Public Class programDateCompareClass
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim CompareResult As Integer

            Try

                CompareResult = Date.Compare(x.StartTime, y.StartTime)

            Catch ex As Exception
                CompareResult = -1
            End Try

            Return CompareResult

        End Function
    End Class


    ''' <summary>
    ''' Entries with equal episode titles are ordered by start time, so two airings of "Pilot" at
    ''' 7pm and 8pm put 7pm first. Unequal titles compare case-insensitively, so "alpha" sorts
    ''' before "Beta". Any exception returns -1.
    ''' </summary>
    Public Class programTitleCompareClass
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim CompareResult As Integer

            Try
                If x.program.EpisodeTitle = y.program.EpisodeTitle Then
                    CompareResult = Date.Compare(x.StartTime, y.StartTime)
                    Return CompareResult
                Else
                    CompareResult = (New CaseInsensitiveComparer).Compare(x.program.EpisodeTitle, y.program.EpisodeTitle)

                End If
            Catch ex As Exception
                CompareResult = -1
            End Try

            Return CompareResult

        End Function
    End Class

End Class
