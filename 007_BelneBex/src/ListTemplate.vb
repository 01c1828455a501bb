' Builds a repeater template that emits one Literal per header, footer or data item, in a grid of
' a given number of columns. Header and footer literals get the template text as it stands. Item
' literals fill in #{Name} tokens when they are data-bound. Template_Binding stores the current
' item's naming container in a shared field, and BindVariables then reads its ItemIndex and
' DataItem to work out each token. From these it computes neighbour item numbers for arrow-key
' navigation, thumbnail paths and sizes, or plain data fields.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Partial Public Class ListTemplate
    Implements ITemplate

    ''' <summary>
    ''' Late-bound naming container of the item being bound, reset on each DataBinding;
    ''' BindVariables reads ItemIndex and DataItem from it, so ExpandVariables depends on
    ''' Template_Binding having set it for item tokens.
    ''' </summary>
    Private container As Object

    Private _RepeaterType As String = Nothing
    Private _TemplateType As ListItemType
    Private _TemplateCode As String

    Private intFirstItemNumber As Integer
    ''' <summary>
    ''' Values returned for a ButtonUp/Down/Left/Right token when the item has no neighbour in that
    ''' direction.
    ''' </summary>
    Private intDefaultButtonUp As Integer = -1
    Private intDefaultButtonDown As Integer = -1
    Private intDefaultButtonLeft As Integer = -1
    Private intDefaultButtonRight As Integer = -1

    ''' <summary>
    ''' Total item count and grid width, used to find an item's row and column.
    ''' </summary>
    Private intItems As Integer = -1
    Private intColumns As Integer = -1

    Private mainCollection As New Collection

    Public Sub New(ByVal RepeaterType As String, ByVal TemplateType As ListItemType, ByVal TemplateCode As String, ByVal Items As Integer, ByVal Columns As Integer, ByVal FirstItemNumber As Integer, ByVal DefaultButtonUp As Integer, ByVal DefaultButtonDown As Integer, ByVal DefaultButtonLeft As Integer, ByVal DefaultButtonRight As Integer)
        _RepeaterType = RepeaterType
        _TemplateType = TemplateType
        _TemplateCode = TemplateCode

        intFirstItemNumber = FirstItemNumber
        intDefaultButtonUp = DefaultButtonUp
        intDefaultButtonDown = DefaultButtonDown
        intDefaultButtonLeft = DefaultButtonLeft
        intDefaultButtonRight = DefaultButtonRight

        intItems = Items
        intColumns = Columns
    End Sub

    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        Dim lc As New Literal

        ' Any other template type, such as Separator, adds an empty Literal.
        Select Case _TemplateType
            Case ListItemType.Header
                lc.Text = _TemplateCode
            Case ListItemType.Item
                AddHandler lc.DataBinding, AddressOf Template_Binding
            Case ListItemType.AlternatingItem
                AddHandler lc.DataBinding, AddressOf Template_Binding
            Case ListItemType.Footer
                lc.Text = _TemplateCode
        End Select

        container.Controls.Add(lc)
    End Sub

    ''' <summary>
    ''' Runs per item during data binding, so the naming container is captured before the text is
    ''' expanded from it.
    ''' </summary>
    Private Sub Template_Binding(ByVal sender As Object, ByVal e As EventArgs)
        Dim lc As Literal = CType(sender, Literal)
        container = lc.NamingContainer
        lc.Text = ExpandVariables(_TemplateCode)
    End Sub

    ''' <summary>
    ''' Replaces every #{...} token with the result of BindVariables for its inner name; text
    ''' without tokens is returned as it is.
    ''' </summary>
    Public Function ExpandVariables(ByVal strText As String)
        Dim strExpression As String = "#\{([^\}]+)\}"
        Dim r As New Regex(strExpression)
        Dim strResult As String = r.Replace(strText, AddressOf BindVariables)

        Return strResult
    End Function

    ''' <summary>
    ''' Group 1 is the token name. Named cases compute a value; any other name falls through to the
    ''' data item field of that name, with DBNull giving an empty string.
    ''' </summary>
    Private Function BindVariables(ByVal m As Match) As String
        If m.Groups.Count > 1 Then
            Dim strDataField As String = m.Groups(1).ToString()

            Select Case strDataField
                Case "ButtonUp"
                    Dim intButtonUp As Integer = intDefaultButtonUp

                    ' Items after the first row point one row back, e.g. columns 4,
                    ' FirstItemNumber 10, ItemIndex 5 gives 5+10-4 = 11.
                    If container.ItemIndex + 1 > intColumns Then
                        intButtonUp = container.ItemIndex + intFirstItemNumber - intColumns
                    End If

                    Return intButtonUp
                Case "ButtonDown"
                    Dim intButtonDown As Integer = intDefaultButtonDown
                    ' With 10 items in 4 columns there are ceil(2.5) = 3 rows. Items on the last
                    ' row keep the default.
                    Dim intRows As Integer = Math.Ceiling(intItems / intColumns)
                    Dim intNewRow As Integer = Math.Ceiling((CDbl(container.ItemIndex) + 1) / intColumns)

                    If intNewRow <> intRows Then
                        ' If the row below is short, point to the last item, e.g. ItemIndex 6:
                        ' 6+1+4 = 11 > 10 gives 10+(first-1). ItemIndex 5 instead gives 5+first+4.
                        If container.ItemIndex + 1 + intColumns > intItems Then
                            intButtonDown = intItems + (intFirstItemNumber - 1)
                        Else
                            intButtonDown = container.ItemIndex + intFirstItemNumber + intColumns
                        End If
                    End If

                    Return intButtonDown
                Case "ButtonLeft"
                    Dim intButtonLeft As Integer = intDefaultButtonLeft
                    Dim intRowNumber As Integer = Math.Ceiling((CDbl(container.ItemIndex) + 1) / intColumns)
                    ' 1-based column, e.g. ItemIndex 4 with 4 columns: row 2, column 5-8+4 = 1.
                    ' The first column keeps the default.
                    Dim intColumnNumber As Integer = container.ItemIndex + 1 - intRowNumber * intColumns + intColumns

                    If Not (container.ItemIndex + 1 = 1 Or intColumnNumber = 1) Then
                        intButtonLeft = container.ItemIndex + intFirstItemNumber - 1
                    End If

                    Return intButtonLeft
                Case "ButtonRight"
                    Dim intButtonRight As Integer = intDefaultButtonRight

                    ' Ceiling and floor differ only when ItemIndex+1 is not a multiple of the
                    ' column count, so the last column and the last item keep the default. With 4
                    ' columns, ItemIndex 3 gives 4/4 = 1 and keeps it.
                    If Math.Ceiling((container.ItemIndex + 1) / intColumns) <> Math.Floor((container.ItemIndex + 1) / intColumns) And container.ItemIndex + 1 < intItems Then
                        intButtonRight = container.ItemIndex + intFirstItemNumber + 1
                    End If

                    Return intButtonRight
                Case "ItemNumber"
                    Return container.ItemIndex + intFirstItemNumber
                Case "ListNumber"
                    Return container.ItemIndex + 1
                Case "CoverThumb"
                    ' Cover is read only when not DBNull, so an empty path selects the default
                    ' icon branch.
                    Dim strCover As String = ""

                    If Not IsDBNull(DataBinder.Eval(container.DataItem, "Cover")) Then
                        strCover = DataBinder.Eval(container.DataItem, "Cover")
                    End If

                    Dim itemtype As Object = DataBinder.Eval(container.DataItem, "Type")

                    ' Only rows of type "Titles" get an image path; all other types get a
                    ' transparent placeholder.
                    If itemtype = "Titles" Then
                        Dim strSerie As Boolean = DataBinder.Eval(container.DataItem, "Serie")
                        Dim intOnline As Integer = DataBinder.Eval(container.DataItem, "Online")

                        If strCover <> "" Then
                            ' The series check comes before the online check, and Online values 1
                            ' and 2 take the same prefix. Each prefix applies only when its user
                            ' configuration value is 1.
                            If strSerie And Common.GetUserConfiguration("ShowSerieIcon", "", 1) = 1 Then
                                Return "Covers/sbs" & strCover & ".jpg"
                            ElseIf intOnline = 1 And Common.GetUserConfiguration("ShowOnlineIcon", "", 1) = 1 Then
                                Return "Covers/onl" & strCover & ".jpg"
                            ElseIf intOnline = 2 And Common.GetUserConfiguration("ShowOnlineIcon", "", 1) = 1 Then
                                Return "Covers/onl" & strCover & ".jpg"
                            Else
                                Return "Covers/tmb" & strCover & ".jpg"
                            End If
                        Else
                            If strSerie And Common.GetUserConfiguration("ShowSerieIcon", "", 1) = 1 Then
                                Return "Images/Movie.Icon.Default.Series.png"
                            ElseIf intOnline = 1 And Common.GetUserConfiguration("ShowOnlineIcon", "", 1) = 1 Then
                                Return "Images/Movie.Icon.Default.Online.png"
                            ElseIf intOnline = 2 And Common.GetUserConfiguration("ShowOnlineIcon", "", 1) = 1 Then
                                Return "Images/Movie.Icon.Default.Online.png"
                            Else
                                Return "Images/Movie.Icon.Default.png"
                            End If
                        End If
                    Else
                        Return "Images/clear.gif"
                    End If
                Case "ThumbWidth"
                    ' Fits the cover into a 100×140 box. A wider-than-box image gets width 100,
                    ' e.g. 200×140: 2 > 1. A tall one is scaled, e.g. 50×280: round(50×140/280) =
                    ' 25. A width of 0 or less gives 100.
                    Dim width As Integer = DataBinder.Eval(container.DataItem, "CoverWidth")

                    If width > 0 Then
                        Dim height As Integer = DataBinder.Eval(container.DataItem, "CoverHeight")

                        If width / 100 > height / 140 Then
                            Return 100
                        Else
                            Return Math.Round(width * (140 / height))
                        End If
                    Else
                        Return 100
                    End If
                Case "ThumbHeight"
                    ' Same fit as ThumbWidth: 200×140 gives round(140×100/200) = 70. A tall image
                    ' or a height of 0 or less gives 140.
                    Dim height As Integer = DataBinder.Eval(container.DataItem, "CoverHeight")

                    If height > 0 Then
                        Dim width As Integer = DataBinder.Eval(container.DataItem, "CoverWidth")

                        If width / 100 > height / 140 Then
                            Return Math.Round(height * (100 / width))
                        Else
                            Return 140
                        End If
                    Else
                        Return 140
                    End If
                Case "NameJSEscaped"
                    ' Name and TagLine are run through Collection.EscapeJavaScript; a DBNull
                    ' TagLine gives an empty string.
                    Return Collection.EscapeJavaScript(DataBinder.Eval(container.DataItem, "Name"))
                Case "TagLineJSEscaped"
                    If Not IsDBNull(DataBinder.Eval(container.DataItem, "TagLine")) Then
                        Return Collection.EscapeJavaScript(DataBinder.Eval(container.DataItem, "TagLine"))
                    Else
                        Return ""
                    End If
            End Select

            If Not IsDBNull(DataBinder.Eval(container.DataItem, strDataField)) Then
                Return DataBinder.Eval(container.DataItem, strDataField)
            Else
                Return ""
            End If
        Else
            ' Reached only if the match has no capture group.
            Return Nothing
        End If
    End Function
End Class
