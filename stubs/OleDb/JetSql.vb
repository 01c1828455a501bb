' Stands in for the Jet 4.0 SQL dialect of the Microsoft.Jet.OLEDB.4.0 provider: turns the Jet SQL the
' program sends into SQLite SQL for the OleDb stand-in (OleDb.vb).
Namespace Global.System.Data.OleDb

    Friend NotInheritable Class JetSql
        Inherits Text.RegularExpressions.Regex
        Private Const NoCase As Text.RegularExpressions.RegexOptions = Text.RegularExpressions.RegexOptions.IgnoreCase

        Public Shared Function Translate(ByVal strSql As String) As String
            ' String literals ('…', "…") and #yyyy-MM-dd# dates are set aside as numbered marks while the text is rewritten.
            Dim lstLiterals As New Collections.Generic.List(Of String)
            Dim sbText As New Text.StringBuilder
            ' Only #yyyy-MM-dd# literals with no time part are read as dates. Jet also accepts
            ' forms such as #1/31/2000# and dates with a time; those are left unchanged here.
            Dim rxDate As New Text.RegularExpressions.Regex("\G#(\d{4}-\d{1,2}-\d{1,2})#")
            Dim i As Integer = 0
            While i < strSql.Length
                Dim chrAt As Char = strSql(i)
                Dim mtcDate As Text.RegularExpressions.Match = rxDate.Match(strSql, i)
                If chrAt = "'"c OrElse chrAt = """"c Then
                    Dim sbLiteral As New Text.StringBuilder
                    i += 1
                    While i < strSql.Length
                        If strSql(i) = chrAt Then
                            If i + 1 >= strSql.Length OrElse strSql(i + 1) <> chrAt Then Exit While
                            i += 1
                        End If
                        sbLiteral.Append(strSql(i))
                        i += 1
                    End While
                    i += 1
                    lstLiterals.Add("'" & sbLiteral.ToString().Replace("'", "''") & "'")
                    sbText.Append(ChrW(1)).Append(lstLiterals.Count - 1).Append(ChrW(2))
                ElseIf mtcDate.Success Then
                    ' The date becomes a text literal, so SQLite compares it as a string, whereas
                    ' Jet compares it as a date value.
                    lstLiterals.Add("'" & Date.Parse(mtcDate.Groups(1).Value, Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd") & "'")
                    sbText.Append(ChrW(1)).Append(lstLiterals.Count - 1).Append(ChrW(2))
                    i += mtcDate.Length
                Else
                    sbText.Append(chrAt)
                    i += 1
                End If
            End While
            Dim s As String = sbText.ToString()

            ' Yes/No literals (Jet's True is -1)
            s = Replace(s, "\bTRUE\b", "-1", NoCase)
            s = Replace(s, "\bFALSE\b", "0", NoCase)

            ' IIF(c, a, b), LEFT(s, n) (compared without case, as Jet does), LEN(s)
            Dim mtcCall As Text.RegularExpressions.Match = Match(s, "\b(IIF|LEFT)\s*\(", NoCase)
            While mtcCall.Success
                Dim intOpen As Integer = mtcCall.Index + mtcCall.Length - 1
                Dim intClose As Integer = ScopeEnd(s, intOpen + 1, False)
                Dim lstArgs As Collections.Generic.List(Of String) = SplitArguments(s.Substring(intOpen + 1, intClose - intOpen - 1))
                Dim strCall As String
                If mtcCall.Groups(1).Value.ToUpperInvariant() = "IIF" Then
                    strCall = "(CASE WHEN " & lstArgs(0) & " THEN " & lstArgs(1) & " ELSE " & lstArgs(2) & " END)"
                Else
                    strCall = "(SUBSTR(" & lstArgs(0) & ", 1, " & lstArgs(1) & ") COLLATE NOCASE)"
                End If
                s = s.Substring(0, mtcCall.Index) & strCall & s.Substring(intClose + 1)
                mtcCall = Match(s, "\b(IIF|LEFT)\s*\(", NoCase)
            End While
            s = Replace(s, "\bLEN\s*\(", "LENGTH(", NoCase)

            ' SELECT [DISTINCT] TOP n … → SELECT [DISTINCT] … LIMIT n at the end of that SELECT (inner ones first)
            Dim mtsTop As Text.RegularExpressions.MatchCollection = Matches(s, "\bSELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", NoCase)
            For k As Integer = mtsTop.Count - 1 To 0 Step -1
                Dim mtcTop As Text.RegularExpressions.Match = mtsTop(k)
                Dim intEnd As Integer = ScopeEnd(s, mtcTop.Index + mtcTop.Length, True)
                ' LIMIT returns at most n rows, whereas Jet's TOP n also returns every row tied
                ' with the last one on the ORDER BY columns.
                s = s.Substring(0, intEnd).TrimEnd() & " LIMIT " & mtcTop.Groups(2).Value & " " & s.Substring(intEnd)
                s = s.Substring(0, mtcTop.Index) & "SELECT " & mtcTop.Groups(1).Value & s.Substring(mtcTop.Index + mtcTop.Length)
            Next

            ' (SELECT … ORDER BY …) UNION ALL (SELECT …) → SELECT * FROM (…) UNION ALL SELECT * FROM (…)
            Dim mtsGroup As Text.RegularExpressions.MatchCollection = Matches(s, "\(\s*SELECT\b", NoCase)
            For k As Integer = mtsGroup.Count - 1 To 0 Step -1
                Dim intOpen As Integer = mtsGroup(k).Index
                Dim intClose As Integer = ScopeEnd(s, intOpen + 1, False)
                If IsMatch(s.Substring(0, intOpen), "\bUNION(\s+ALL)?\s*$", NoCase) OrElse IsMatch(s.Substring(intClose + 1), "^\s*UNION\b", NoCase) Then
                    s = s.Substring(0, intOpen) & "SELECT * FROM " & s.Substring(intOpen)
                End If
            Next

            ' Jet DDL types: COUNTER; TEXT(n) and MEMO compare without case, as in Jet; YESNO is No by default
            ' and, as in Jet, keeps any non-zero as -1 (two triggers a column, dropped with the column)
            Dim mtcTable As Text.RegularExpressions.Match = Match(s, "^\s*(CREATE|ALTER)\s+TABLE\s+(\w+)", NoCase)
            If mtcTable.Success Then
                Dim strTable As String = mtcTable.Groups(2).Value
                Dim sbTriggers As New Text.StringBuilder
                For Each mtcColumn As Text.RegularExpressions.Match In Matches(s, "(\w+)\s+YESNO\b", NoCase)
                    For Each strEvent As String In {"INSERT", "UPDATE OF " & mtcColumn.Groups(1).Value}
                        sbTriggers.AppendFormat("; CREATE TRIGGER ""yes/no {0}.{1} {2}"" AFTER {3} ON {0} WHEN NEW.{1} NOT IN (0, -1) BEGIN UPDATE {0} SET {1} = -1 WHERE rowid = NEW.rowid; END", strTable, mtcColumn.Groups(1).Value, strEvent.Split(" "c)(0), strEvent)
                    Next
                Next
                Dim mtcDrop As Text.RegularExpressions.Match = Match(s, "\bDROP\s+COLUMN\s+(\w+)", NoCase)
                If mtcDrop.Success Then s = String.Format("DROP TRIGGER IF EXISTS ""yes/no {0}.{1} INSERT""; DROP TRIGGER IF EXISTS ""yes/no {0}.{1} UPDATE""; ", strTable, mtcDrop.Groups(1).Value) & s
                ' Every COUNTER column is made the primary key here, even where the Jet statement
                ' names no PRIMARY KEY.
                s = Replace(s, "\bCOUNTER(\s+CONSTRAINT\s+\w+)?(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", NoCase)
                ' The n of TEXT(n) is kept, but SQLite does not enforce it, whereas Jet rejects
                ' text longer than the field size.
                s = Replace(s, "\bTEXT\b(\s*\(\s*\d+\s*\))?", "TEXT$1 COLLATE NOCASE", NoCase)
                s = Replace(s, "\bMEMO\b", "TEXT COLLATE NOCASE", NoCase)
                s = Replace(s, "\bYESNO\b", "YESNO DEFAULT 0", NoCase).TrimEnd(";"c, " "c) & sbTriggers.ToString()
            End If

            Return Replace(s, ChrW(1) & "(\d+)" & ChrW(2), Function(m As Text.RegularExpressions.Match) lstLiterals(CInt(m.Groups(1).Value)))
        End Function

        ' Position of the ")" that closes the group begun before intStart; with bolSelect also of a ";"
        ' or UNION at that level, or the end of the text.
        Private Shared Function ScopeEnd(ByVal s As String, ByVal intStart As Integer, ByVal bolSelect As Boolean) As Integer
            Dim intDepth As Integer = 0
            For p As Integer = intStart To s.Length - 1
                If s(p) = "("c Then
                    intDepth += 1
                ElseIf s(p) = ")"c Then
                    If intDepth = 0 Then Return p
                    intDepth -= 1
                ElseIf bolSelect AndAlso intDepth = 0 AndAlso (s(p) = ";"c OrElse (String.Compare(s, p, "UNION", 0, 5, True) = 0 AndAlso Char.IsWhiteSpace(s(p - 1)))) Then
                    Return p
                End If
            Next
            Return s.Length
        End Function

        Private Shared Function SplitArguments(ByVal s As String) As Collections.Generic.List(Of String)
            Dim lstArgs As New Collections.Generic.List(Of String)
            Dim intDepth As Integer = 0
            Dim intFrom As Integer = 0
            For p As Integer = 0 To s.Length - 1
                If s(p) = "("c Then intDepth += 1
                If s(p) = ")"c Then intDepth -= 1
                If s(p) = ","c AndAlso intDepth = 0 Then
                    lstArgs.Add(s.Substring(intFrom, p - intFrom))
                    intFrom = p + 1
                End If
            Next
            lstArgs.Add(s.Substring(intFrom))
            Return lstArgs
        End Function
    End Class

End Namespace
