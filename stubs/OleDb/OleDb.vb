' Stands in for System.Data.OleDb with the Microsoft.Jet.OLEDB.4.0 provider (Mono's OleDb throws, even
' from finalizers): the members the program calls, backed by SQLite through Mono.Data.Sqlite. The
' "Data Source" file (belnebex.mdb) is a SQLite file; JetSql.vb turns the Jet SQL into SQLite SQL.
' A reader holds its rows in memory, so no read lock outlives ExecuteReader and other connections may write.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend Inner As Mono.Data.Sqlite.SqliteConnection
        Public Property ConnectionString As String

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Sub Open()
            Dim strFile As String = ""
            For Each strPart As String In ConnectionString.Split(";"c)
                Dim intEq As Integer = strPart.IndexOf("="c)
                If intEq > 0 AndAlso strPart.Substring(0, intEq).Trim().ToLowerInvariant() = "data source" Then strFile = strPart.Substring(intEq + 1).Trim()
            Next
            If IO.Path.DirectorySeparatorChar = "/"c Then strFile = strFile.Replace("\"c, "/"c)
            ' The real Jet provider reports a missing database file as an OleDbException; this
            ' stub throws FileNotFoundException instead, with the same message text.
            If Not IO.File.Exists(strFile) Then Throw New IO.FileNotFoundException("Could not find file '" & strFile & "'.", strFile)
            Inner = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & strFile & ";Version=3;Default Timeout=30")
            Inner.Open()
        End Sub

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Dim cmd As New OleDbCommand()
            cmd.Connection = Me
            Return cmd
        End Function
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New Collections.Generic.List(Of OleDbParameter)

        Public Function Add(ByVal value As OleDbParameter) As OleDbParameter
            Items.Add(value)
            Return value
        End Function

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, value))
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        ' Jet binds "?" by position, whatever the parameter's name.
        Private Function Build() As Mono.Data.Sqlite.SqliteCommand
            If Connection Is Nothing OrElse Connection.Inner Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
            Dim cmd As Mono.Data.Sqlite.SqliteCommand = Connection.Inner.CreateCommand()
            cmd.CommandText = JetSql.Translate(CommandText)
            For Each prm As OleDbParameter In Parameters.Items
                Dim prmInner As New Mono.Data.Sqlite.SqliteParameter()
                prmInner.Value = If(prm.Value Is Nothing, DBNull.Value, If(TypeOf prm.Value Is Boolean, CInt(prm.Value), prm.Value))
                cmd.Parameters.Add(prmInner)
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As Mono.Data.Sqlite.SqliteCommand = Build()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Using cmd As Mono.Data.Sqlite.SqliteCommand = Build()
                Using rdr As Mono.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader()
                    Return New OleDbDataReader(rdr)
                End Using
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Dim rdr As OleDbDataReader = ExecuteReader()
            If rdr.Read() Then Return rdr.GetValue(0)
            Return Nothing
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Names As New Collections.Generic.List(Of String)
        Friend ReadOnly Rows As New Collections.Generic.List(Of Object())
        Private intRow As Integer = -1

        Friend Sub New(ByVal rdr As Mono.Data.Sqlite.SqliteDataReader)
            For i As Integer = 0 To rdr.FieldCount - 1
                Names.Add(rdr.GetName(i))
            Next
            While rdr.Read()
                Dim aryValues(rdr.FieldCount - 1) As Object
                For i As Integer = 0 To rdr.FieldCount - 1
                    Dim objValue As Object = rdr.GetValue(i)
                    ' Jet's Long (COUNTER, Long, COUNT, integer literals) is 32-bit
                    If TypeOf objValue Is Long AndAlso CLng(objValue) >= Integer.MinValue AndAlso CLng(objValue) <= Integer.MaxValue Then objValue = CInt(CLng(objValue))
                    aryValues(i) = objValue
                Next
                Rows.Add(aryValues)
            End While
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return Names.Count
            End Get
        End Property

        Friend Function GetName(ByVal i As Integer) As String
            Return Names(i)
        End Function

        Public Function Read() As Boolean
            intRow += 1
            Return intRow < Rows.Count
        End Function

        ''' <summary>
        ''' Close does nothing in this stub, so Read and GetValue keep working afterwards; the real
        ''' OleDbDataReader is closed by this call and throws if it is read again.
        ''' </summary>
        Public Sub Close()
        End Sub

        ''' <summary>
        ''' Called before the first Read, this indexes Rows(-1) and throws
        ''' ArgumentOutOfRangeException, where the real reader throws InvalidOperationException
        ''' because no data is present.
        ''' </summary>
        Public Function GetValue(ByVal i As Integer) As Object
            Return Rows(intRow)(i)
        End Function

        Public Function IsDBNull(ByVal i As Integer) As Boolean
            Return GetValue(i) Is DBNull.Value
        End Function

        Public Function GetString(ByVal i As Integer) As String
            Return Convert.ToString(GetValue(i), Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' This stub converts any convertible value through Convert. The real typed getters, like
        ''' this one and GetString, GetBoolean and GetDateTime, throw InvalidCastException when the
        ''' column does not already hold that type.
        ''' </summary>
        Public Function GetInt32(ByVal i As Integer) As Integer
            Return Convert.ToInt32(GetValue(i))
        End Function

        Public Function GetBoolean(ByVal i As Integer) As Boolean
            Return Convert.ToBoolean(GetValue(i))
        End Function

        Public Function GetDateTime(ByVal i As Integer) As DateTime
            Return Convert.ToDateTime(GetValue(i), Globalization.CultureInfo.InvariantCulture)
        End Function

        ' Column type: that of the column's non-null values when they share one, else Object.
        Friend Function GetFieldType(ByVal i As Integer) As Type
            Dim typColumn As Type = Nothing
            For Each aryValues As Object() In Rows
                If aryValues(i) IsNot DBNull.Value Then
                    If typColumn Is Nothing Then
                        typColumn = aryValues(i).GetType()
                    ElseIf typColumn IsNot aryValues(i).GetType() Then
                        Return GetType(Object)
                    End If
                End If
            Next
            Return If(typColumn, GetType(Object))
        End Function

        ''' <summary>
        ''' Only ColumnName and DataType are filled here. The real schema table has many more
        ''' columns, such as ColumnOrdinal, ColumnSize and AllowDBNull.
        ''' </summary>
        Public Function GetSchemaTable() As DataTable
            Dim tblSchema As New DataTable("SchemaTable")
            tblSchema.Columns.Add("ColumnName", GetType(String))
            tblSchema.Columns.Add("DataType", GetType(Type))
            For i As Integer = 0 To FieldCount - 1
                tblSchema.Rows.Add(Names(i), GetFieldType(i))
            Next
            Return tblSchema
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly cmdSelect As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            cmdSelect = selectCommand
        End Sub

        ' Adds the rows to the named table (made if absent); a repeated column name gets a number, as OleDb does.
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim rdr As OleDbDataReader = cmdSelect.ExecuteReader()
            Dim tbl As DataTable = dataSet.Tables(srcTable)
            If tbl Is Nothing Then
                tbl = dataSet.Tables.Add(srcTable)
                For i As Integer = 0 To rdr.FieldCount - 1
                    Dim strName As String = rdr.GetName(i)
                    Dim intSuffix As Integer = 0
                    While tbl.Columns.Contains(If(intSuffix = 0, strName, strName & intSuffix))
                        intSuffix += 1
                    End While
                    tbl.Columns.Add(If(intSuffix = 0, strName, strName & intSuffix), rdr.GetFieldType(i))
                Next
            End If
            ' Rows are added by position, even into a table that already existed with other
            ' columns. The real adapter matches result columns to table columns by name.
            For Each aryValues As Object() In rdr.Rows
                tbl.Rows.Add(aryValues)
            Next
            Return rdr.Rows.Count
        End Function
    End Class

End Namespace
