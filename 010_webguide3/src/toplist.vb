Imports Microsoft.Win32
Imports System.Xml.Serialization
Imports System.xml
Imports ehiProxy
Imports System.IO
Imports System.Collections
Imports Microsoft.Ehome.Epg
Imports System.Data
Imports System.Web
Imports System.Web.Services.Protocols
''' <summary>
''' Exchanges recording-schedule data with the remote service. sendList reads the local recording
''' schedule, looks up each item's program in the guide, packs the results with client details into
''' a DataSet, and uploads it as XML. getList and getListByRegion fetch lists back. Errors are
''' recorded in lastError.
''' </summary>
Public Class TopList

    ''' <summary>
    ''' Loaded lazily by sendList through loadRec, then reused by later calls on the same instance.
    ''' </summary>
    Private rec As ehiProxy.RecordingML
    ''' <summary>
    ''' Holds the text of the most recent exception. It is not cleared when a later call succeeds.
    ''' </summary>
    Public lastError As String = ""

    ''' <summary>
    ''' GetRecordingDispatcher fills rc through its argument. The dispatcher then fills rec, and
    ''' both helper references are dropped afterward.
    ''' </summary>
    Public Sub loadRec()
        Dim rc As ehiProxy.RecordingDispatcher
        Dim mgr As New ehiProxy.ResourceMgr
        mgr.GetRecordingDispatcher(rc)
        rc.GetRecordingML(rec, False)
        rc = Nothing
        mgr = Nothing
    End Sub

    ''' <summary>
    ''' Uses a 20-second timeout. On failure it stores the error and echoes it to response if one
    ''' was given. Because no value is returned in that case, the function returns Nothing.
    ''' </summary>
    Public Function getList(Optional ByVal response As HttpResponse = Nothing) As String
        Try

            Dim tl As New com.lanrorio.ws
            tl.Timeout = 20000

            Return tl.GetScheduleItems

        Catch ex As Exception
            lastError = ex.ToString
            If Not response Is Nothing Then
                response.Write(ex.ToString)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same flow as getList, but the region is passed to the service.
    ''' </summary>
    Public Function getListByRegion(ByVal region As String, Optional ByVal response As HttpResponse = Nothing) As String
        Try
            Dim tl As New com.lanrorio.ws
            tl.Timeout = 20000
            Return tl.GetScheduleItemsByRegion(region)

        Catch ex As Exception
            lastError = ex.ToString
            If Not response Is Nothing Then
                response.Write(ex.ToString)
            End If
        End Try
    End Function

    Public Function sendList(ByVal seriesOnly As Boolean, Optional ByVal response As HttpResponse = Nothing) As String

        If rec Is Nothing Then
            loadRec()
        End If

        Dim arrMediaExperience As New Collections.ArrayList

        Dim clientid As String
        Dim country As String
        Dim geoid As String

        ' The DataSet name becomes the XML root element. The "info" and "schedules" tables become
        ' repeated child elements.
        Dim ds As New System.Data.DataSet("ScheduleItems")

        Dim dt As New System.Data.DataTable("info")
        Dim dc As System.Data.DataColumn
        dc = dt.Columns.Add("clientid", Type.GetType("System.String"))
        dc = dt.Columns.Add("datetime", Type.GetType("System.DateTime"))
        dc = dt.Columns.Add("country", Type.GetType("System.String"))
        dc = dt.Columns.Add("geoid", Type.GetType("System.String"))
        dc = dt.Columns.Add("languageid", Type.GetType("System.String"))

        ds.Tables.Add(dt)

        Dim dt_programs As New System.Data.DataTable("schedules")

        dc = dt_programs.Columns.Add("prid", Type.GetType("System.String"))
        dc = dt_programs.Columns.Add("title", Type.GetType("System.String"))
        dc = dt_programs.Columns.Add("sub_title", Type.GetType("System.String"))
        dc = dt_programs.Columns.Add("series_id", Type.GetType("System.String"))
        dc = dt_programs.Columns.Add("ep_id", Type.GetType("System.String"))
        dc = dt_programs.Columns.Add("is_generic", Type.GetType("System.String"))
        ds.Tables.Add(dt_programs)

        Dim dr As System.Data.DataRow

        ' The key is opened read-only. If it is absent, rk is Nothing and the GetValue call throws
        ' outside any Try, so the exception reaches the caller.
        Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Media Center\Service\EPG", False)

        clientid = CStr(rk.GetValue("clientid"))
        country = CStr(rk.GetValue("country"))
        geoid = CStr(rk.GetValue("geoid"))
        Dim languageid As String = CStr(rk.GetValue("languageid"))
        rk.Close()

        ' The info table gets exactly one row, stamped with the current local time.
        dr = dt.NewRow()

        dr("clientid") = clientid
        dr("country") = country
        dr("geoid") = geoid
        dr("languageid") = languageid
        dr("datetime") = Now()
        dt.Rows.Add(dr)

        ' The same working-directory setup as the about page is needed before Guide.Initialize.
        Environment.CurrentDirectory = New DirectoryInfo(utility.GetFolderPath(Environment.SpecialFolder.System)).Parent.FullName & "\ehome"

        Guide.Initialize()
        Dim epgData As New Ehepgdat()
        Dim epg As Microsoft.Ehome.Epg.Guide = CType(Guide.CurrentEPG, Microsoft.Ehome.Epg.Guide)

        ' Only schedule items matching the given state value are sent.
        For Each rsi As ehiProxy.IRecordingScheduleItem In rec.RecordingScheduleItems.ItemsWithState(CType(32799, ehiProxy.DVRSTATE))
            dr = dt_programs.NewRow

            ' Items with no matching guide program are skipped. Their new row is never added, so
            ' it is discarded.
            Dim prog As ehiProxy.Program = epg.GetProgramForScheduleEntryId(rsi.ScheduleEntryID)

            If Not prog Is Nothing Then

                dr("prid") = prog.Id
                dr("title") = prog.Title
                dr("sub_title") = prog.EpisodeTitle
                dr("series_id") = prog.SeriesId
                dr("ep_id") = prog.EpisodeId
                ' The Boolean is stored as text because the column is typed String.
                dr("is_generic") = prog.IsGeneric

                If Not response Is Nothing Then
                    ' Diagnostic echo of each program, HTML-encoded so titles cannot inject
                    ' markup.
                    response.Write(HttpUtility.HtmlEncode(prog.Id & " - " & prog.Title & " - " & prog.IsGeneric & prog.SeriesId & " - " & prog.EpisodeId) & "<br>")
                End If

                dt_programs.Rows.Add(dr)
            End If

        Next

        If Not response Is Nothing Then
            For Each st As String In arrMediaExperience

            Next
        End If

        Try

            Dim ws As New com.lanrorio.ws
            ' Uses a 15-second upload timeout, shorter than the 20 seconds used by the fetch
            ' calls.
            ws.Timeout = 15000

            Dim sw As New StringWriter

            ' The XML is written without a schema, e.g.
            ' <ScheduleItems><info>…</info><schedules>…</schedules></ScheduleItems>.
            ds.WriteXml(sw)

            ' Returns the service's reply. On failure, the exception text is returned instead, so
            ' callers receive a string either way.
            Return ws.SetScheduleItems(clientid, sw.ToString)

        Catch ex As Exception
            lastError = ex.ToString
            If Not response Is Nothing Then
                response.Write(ex.ToString)
            End If
            Return lastError
        End Try


    End Function

End Class
