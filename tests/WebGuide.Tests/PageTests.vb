' One test per page job, through the site as serve.sh serves it (copy of the site, password "pw").
Public Class PageTests
    Implements IClassFixture(Of Site)
    ''' <summary>
    ''' The class fixture is one instance shared by all tests here, so recordings and settings made
    ''' by one test carry over into the next.
    ''' </summary>
    Private ReadOnly S As Site
    ''' <summary>
    ''' The fixture's logged-in session. Tests that need a client without a log-in create their own
    ''' Session.
    ''' </summary>
    Private ReadOnly U As Session

    Public Sub New(ByVal site As Site)
        S = site
        U = site.User
    End Sub

    ''' <summary>
    ''' Opens the popup for a guide entry and, unless button is "", posts back program_info1$ plus
    ''' the button name. It returns the page after that postback.
    ''' </summary>
    Private Function Popup(ByVal id As String, ByVal button As String) As String
        Dim p As String = U.Get("program_info_popup.aspx?guid=" & id)
        Return If(button = "", p, U.Post(p, "program_info1$" & button))
    End Function

    <Fact> Sub Password_RefusesWrongAndAcceptsRight()
        Dim b As New Session()
        ' A new Session carries no log-in, so the guide page must redirect it to password.aspx, as
        ' LastUrl shows.
        Dim p As String = b.Get("epg_grid.aspx")
        Assert.EndsWith("/password.aspx", b.LastUrl)
        ' The password form is posted first with a wrong password and then with the right one. The
        ' right one lands on the page showing "Recently recorded".
        p = b.Post(p, "reload_button", "password", "nope")
        Assert.Contains("Incorrect Password", p)
        p = b.Post(p, "reload_button", "password", "pw")
        Assert.Contains("Recently recorded", p)
    End Sub

    ' An exclusion list holding another machine's address (127.0.0.10) does not excuse this client (127.0.0.1).
    <Fact> Sub Password_AskedOfAClientThatOnlyBeginsAnExcludedAddress()
        ' A recording is scheduled first so that a request_edit URL with a real req_id is among
        ' the pages that must ask for the password.
        Dim edit As String = Regex.Match(Popup(Site.Entry(5, 4, 6), "button_record"), "request_edit.aspx\?req_id=\d+").Value
        Dim cfg As String = Path.Combine(S.Root, "site", "web.config"), given As String = File.ReadAllText(cfg)
        ' Replaces the empty exclude_ips value in the site's web.config. Per Restarted, a change
        ' there starts the site anew.
        File.WriteAllText(cfg, given.Replace("key=""exclude_ips"" value=""""", "key=""exclude_ips"" value=""127.0.0.10"""))
        Try
            ' Waits for the restart so that the new exclusion is in force before any page is
            ' requested.
            Restarted()
            For Each page As String In {"default.aspx", "about.aspx", "epg_channel.aspx?id=4", "epg_search.aspx", "recordings.aspx", "recommend.aspx", "request_add.aspx", edit, "media.aspx"}
                ' Each page gets a fresh Session with no log-in, so only the address exclusion
                ' could let the request through.
                Dim b As New Session()
                b.Get(page)
                Assert.EndsWith("/password.aspx", b.LastUrl)
            Next
        Finally
            ' Finally restores the original config even after a failed assert. It then waits for
            ' the restart and logs the shared session in again, because a restart drops log-ins.
            File.WriteAllText(cfg, given)
            Restarted()
            S.Login()
        End Try
    End Sub

    <Fact> Sub Home_ShowsRecordingsAndConflictIcon()
        Popup(Site.Entry(2, 1, 6), "button_record")
        ' The first entry is recorded, then an entry that clashes with it; the second popup must
        ' report the conflict.
        Assert.Contains("Didn't schedule due to conflict", Popup(Site.Entry(4, 1, 6), "button_record"))
        Dim p As String = U.Get("default.aspx")
        Assert.Contains("Harbor Lights: ""Fog Warning""", p)
        ' Singleline lets .* cross line breaks, so the conflict icon only needs to follow Morning
        ' News somewhere after "Coming up".
        Assert.Matches(New Regex("Coming up.*Morning News.*warning_single.gif", RegexOptions.Singleline), p)
    End Sub

    <Fact> Sub Grid_PagesThroughTimeWithGenreColours()
        Dim p As String = U.Get("epg_grid.aspx")
        Assert.Equal(7, Regex.Matches(p, "class=""grid_channel""").Count)
        Assert.Contains("grid_kids", p)
        ' Parses the first time heading of a grid page as a date.
        Dim first As Func(Of String, Date) = Function(x) CDate(Regex.Match(x, "colspan=""6"" class=""search_header"">([^<]*)<").Groups(1).Value)
        ' One forward step must move the first heading by 90 minutes. Adding 1440 and taking Mod
        ' 1440 keeps the difference within a day: 23:00 to 00:30 gives -1350, and (-1350 + 1440)
        ' Mod 1440 = 90.
        Assert.Equal(90.0, (first(U.Post(p, "time_forward")).Subtract(first(p)).TotalMinutes + 1440) Mod 1440)
    End Sub

    <Fact> Sub Channel_ListsTheWeekWithNeighbours()
        ' Channel 4's page must show its name and link to channels 2 and 5. The next test shows
        ' that id 3 is not a known channel.
        Dim p As String = U.Get("epg_channel.aspx?id=4")
        Assert.Contains("4 - KFOR Four (NBC)", p)
        Assert.Contains("epg_channel.aspx?id=2", p)
        Assert.Contains("epg_channel.aspx?id=5", p)
        ' &#39; is the HTML-encoded quote around the entry id in the getInfo call.
        Assert.Contains("getInfo(&#39;" & Site.Entry(4, 1, 20) & "&#39;,false)", p)
    End Sub

    <Fact> Sub Channel_UnknownNumberShowsAnEmptyPage()
        ' An unknown channel still renders the page frame, recognised by its header label.
        Assert.Contains("header_label", U.Get("epg_channel.aspx?id=3"))
    End Sub

    <Fact> Sub ProgramDetails_RecordOnceSeriesAndCancel()
        Dim id As String = Site.Entry(9, 2, 9)
        ' Recording once shows the single-record icon. Don't-record must then offer the record
        ' button again.
        Assert.Contains("recordsingle.gif", Popup(id, "button_record"))
        Dim p As String = Popup(id, "button_dont_record")
        Assert.Contains("program_info1$button_record&", p)
        ' Each Popup call reopens the popup, so the second call shows the state after the series
        ' was cancelled.
        Assert.Contains("recordseries", Popup(Site.Entry(2, 2, 8), "button_record_series"))
        Assert.DoesNotContain("recordseries", Popup(Site.Entry(2, 2, 8), "button_cancel_series"))
    End Sub

    <Fact> Sub About_ShowsVersionGuideDatesAndRegion()
        Dim p As String = U.Get("about.aspx")
        Assert.Contains("3.0.15", p)
        ' The last guide date must be seven days from today, written in this process's short date
        ' format.
        Assert.Contains(">" & Date.Today.AddDays(7).ToShortDateString() & "<", p)
        Assert.Contains("United States (US)", p)
    End Sub

    <Fact> Sub Calendar_HandsTheDayToTheField()
        ' For a selected 3/5/2027, the page calls setField for f1 with a value beginning 3/1/2027,
        ' the first day of that month.
        Assert.Contains("window.parent.setField(&#39;f1&#39;,&#39;3/1/2027", U.Get("dropin_calendar.aspx?selected_date=3/5/2027&field_id=f1"))
    End Sub

    <Fact> Sub Recordings_ListsAndRemovesAll()
        ' Scheduling one more entry gives remove_all something to remove.
        Popup(Site.Entry(11, 2, 0), "button_record")
        Assert.Contains("Harbor Lights", U.Get("recordings.aspx"))
        Assert.Contains("Summer Road", U.Get("recordings.aspx?scheduled=1"))
        ' remove_all on the scheduled view must leave no getInfo links, while the recorded list
        ' keeps its shows.
        Dim p As String = U.Get("recordings.aspx?scheduled=1&remove_all=1")
        Assert.DoesNotContain("getInfo", p)
        Assert.Contains("Harbor Lights", U.Get("recordings.aspx"))
    End Sub

    <Fact> Sub RequestAdd_SchedulesManualRecording()
        Dim p As String = U.Get("request_add.aspx")
        ' Posts the add form by its own field names: a one-hour slot four days ahead on channel 7,
        ' with frequency 0.
        U.Post(p, "Add_request1$save_button", "Add_request1$recording_title", "Garden Time", "Add_request1$channel_list", "7",
               "Add_request1$record_date", Date.Today.AddDays(4).ToShortDateString(), "Add_request1$starttime_hour", "9", "Add_request1$starttime_minute", "00",
               "Add_request1$endtime_hour", "10", "Add_request1$endtime_minute", "00", "Add_request1$frequency_list", "0")
        Assert.Contains("Garden Time", U.Get("recordings.aspx?scheduled=1"))
    End Sub

    <Fact> Sub RequestAdd_EveryDayRecordsOnEachDay()
        Dim p As String = U.Get("request_add.aspx")
        ' The value of the "Every day" option is read from the page rather than written in.
        U.Post(p, "Add_request1$save_button", "Add_request1$recording_title", "Night Time", "Add_request1$channel_list", "11",
               "Add_request1$record_date", Date.Today.AddDays(1).ToShortDateString(), "Add_request1$starttime_hour", "4", "Add_request1$starttime_minute", "00",
               "Add_request1$endtime_hour", "5", "Add_request1$endtime_minute", "00", "Add_request1$frequency_list", Regex.Match(p, "value=""(\d+)"">Every day<").Groups(1).Value)
        ' At least seven "Ch 11" entries show that the daily request became a week of scheduled
        ' recordings.
        Assert.True(Regex.Matches(U.Get("recordings.aspx?scheduled=1"), """Ch 11 ").Count >= 7, "a week of daily recordings")
    End Sub

    <Fact> Sub RequestEdit_SavesPadding()
        Dim p As String = Popup(Site.Entry(5, 3, 6), "button_record")
        ' The record popup links to the edit page of the new request; the req_id is taken from
        ' that link.
        Dim edit As String = Regex.Match(p, "request_edit.aspx\?req_id=\d+").Value
        p = U.Post(U.Get(edit), "edit_request1$save_button", "edit_request1$post_padding_list", "10")
        ' After post padding 10 is saved, reloading the edit page must show 10 as selected.
        Assert.Matches("<option selected=""selected"" value=""10"">", U.Get(edit))
    End Sub

    <Fact> Sub Search_FindsByKeywordAndCategory()
        Assert.Contains("Fog Warning", U.Get("epg_search.aspx?keyword=Harbor%20Lights"))
        ' Opens the category panel, then posts the first category and its first subcategory by
        ' their control names.
        Dim p As String = U.Post(U.Get("epg_search.aspx"), "category_panel_button")
        p = U.Post(U.Post(p, "category_list$ctl00$ctl00"), "subcategory_list$ctl00$ctl00")
        Assert.Contains("Summer Road", p)
        ' The count before "shows found" must be a positive number.
        Assert.Matches("found_count"">[1-9]\d* shows found", p)
    End Sub

    <Fact> Sub Media_BrowsesSubFolderAndDownloads()
        ' Posts the first folder in the media list. Posting its first item then answers with that
        ' file's own content.
        Dim p As String = U.Post(U.Get("media.aspx"), "folder_list$ctl00$ctl00")
        Assert.Contains(">Holiday</a>", p)
        Assert.Equal("sample holiday video" & vbLf, U.Post(p, "item_list$ctl00$ctl00"))
    End Sub

    <Fact> Sub Settings_EverySaveAnswersAndAnEarlierPagePostsBack()
        ' Fetched before any save, so an old form can be posted after the settings have changed.
        Dim earlier As String = U.Get("settings.aspx")
        ' Each value is saved on a freshly loaded page. The repeated values save settings that
        ' were already stored once.
        For Each rows As String In {"2", "3", "5", "6", "8", "10", "2", "3", "5", "6"}
            U.Post(U.Get("settings.aspx"), "save_button", "use_password", "on", "password", "pw", "homepage_rows", rows, "color_grid", "on")
            ' After saving, the session must end on the site root or on password.aspx.
            Assert.Matches("/(password\.aspx)?$", U.LastUrl)
            Assert.Contains("selected=""selected"" value=""" & rows & """", U.Get("settings.aspx"))
        Next
        Restarted()
        ' The old form, posted after a restart, leaves out homepage_rows; afterwards 4 must be the
        ' selected value.
        U.Post(earlier, "save_button", "use_password", "on", "password", "pw", "color_grid", "on")
        Assert.Contains("selected=""selected"" value=""4""", U.Get("settings.aspx"))
        ' Waits for the site to restart and logs the shared session in again for the tests that
        ' follow.
        Restarted()
        S.Login()
    End Sub

    ''' <summary>Waits until the site has been started anew since web.config last changed (its log-ins are lost then).</summary>
    Private Sub Restarted()
        Dim pid As String = Path.Combine(S.Root, "run", "fastcgi.pid"), cfg As String = Path.Combine(S.Root, "site", "web.config")
        ' Polls up to 100 times at 100 ms, about ten seconds in all, and returns once the pid file
        ' is newer than web.config. On timeout it returns without failing.
        For i As Integer = 1 To 100
            If File.GetLastWriteTimeUtc(pid) > File.GetLastWriteTimeUtc(cfg) Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub

    ' The recordings folder (the Media Center's RecordPath) has capitals in its path.
    <Fact> Sub RecordedShow_OffersStream()
        Assert.Contains("program_info_recorded1$button_stream", U.Get("program_info_popup.aspx?guid=1&recorded=1"))
    End Sub

    ' Shared as the wizard shares it, a recorded show offers Delete, which goes through the Recycler.
    <Fact> Sub RecordedShow_DeletedThroughTheShare()
        ' Runs the net stub to share the recordings folder as "Recorded TV". NET_SHARES points the
        ' stub at a shares folder under the site root.
        Dim psi As New ProcessStartInfo(Path.Combine(S.Repo, "stubs/WindowsTools/net"), "share ""Recorded TV""=""" & S.Recorded & """") With {.UseShellExecute = False}
        psi.EnvironmentVariables("NET_SHARES") = Path.Combine(S.Root, "shares")
        Process.Start(psi).WaitForExit()
        ' Single fails the test unless exactly one file in the recordings folder ends in
        ' _2.dvr-ms.
        Dim recording As String = Directory.GetFiles(S.Recorded, "*_2.dvr-ms").Single()
        U.Post(U.Get("program_info_popup.aspx?guid=2&recorded=1"), "program_info_recorded1$button_delete")
        Assert.False(File.Exists(recording))
        ' Guid 2 must no longer be listed as a recorded show.
        Assert.DoesNotContain("getInfo(&#39;2&#39;,true)", U.Get("recordings.aspx"))
    End Sub

    <Fact> Sub Mobile_RecordsAndCancels()
        Assert.Contains("mobile_program_info_popup.aspx?guid=", U.Get("mobile/"))
        Dim url As String = "mobile/mobile_program_info_popup.aspx?guid=" & Site.Entry(7, 3, 10)
        ' The mobile popup takes the same program_info1 buttons as the desktop popup.
        U.Post(U.Get(url), "program_info1$button_record")
        Dim p As String = U.Get(url)
        Assert.Contains("recordsingle.gif", p)
        U.Post(p, "program_info1$button_dont_record")
        ' After don't-record, reloading the page must no longer show the single-record icon.
        Assert.DoesNotContain("recordsingle.gif", U.Get(url))
    End Sub
End Class
