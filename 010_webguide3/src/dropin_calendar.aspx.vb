Imports System
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls

Public Class dropin_calendar
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents body As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cal As System.Web.UI.WebControls.Calendar

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Both the selected and the visible date come from selected_date, so the month shown
        ' contains the highlighted day. An unparsable or missing value falls back to today.
        If IsDate(Request("selected_date")) Then
            cal.SelectedDate = CStr(Request("selected_date"))
        Else
            cal.SelectedDate = Now
        End If

        If IsDate(Request("selected_date")) Then
            cal.VisibleDate = CStr(Request("selected_date"))
        Else
            cal.VisibleDate = Now
        End If

    End Sub

    Private Sub cal_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles cal.DayRender
        ' Concatenating the date gives its short date text only, because VB omits a midnight time.
        ' field_id is escaped so it cannot end the script string.
        e.Cell.Attributes.Add("onclick", "window.parent.setField('" & JsString(Request("field_id")) & "','" & e.Day.Date & "');")
    End Sub

    Private Shared Function JsString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        Dim c As Char
        For Each c In value
            If Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(Convert.ToInt32(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

    Private Sub cal_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cal.SelectionChanged

    End Sub
End Class
