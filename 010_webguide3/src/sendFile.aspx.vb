' Sends a file, whose path comes from session state, to the browser in chunks. Page_Load reads the
' "playfile" and "stream" session values, passes them to SendFile, then clears "playfile" so a
' repeat request stops at the empty-path check. SendFile sets a video content type and
' disposition, then copies the file to the response while the client stays connected.
Option Strict Off
Option Explicit On 

Imports System.IO
Public Class sendFile
    Inherits System.Web.UI.Page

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim fnfull As String = CType(Session("playfile"), String)
        SendFile(fnfull, CType(Session("stream"), Boolean))
        Session("playfile") = ""
    End Sub
    Private Sub SendFile(ByVal file As String, ByVal stream As Boolean)
        If file = "" Then Return
        ' The content type comes from the extension, so "clip.wmv" gives "video/x-ms-wmv".
        Response.ContentType = "video/x-ms-" & New System.IO.FileInfo(file).Extension.TrimStart("."c)
        If stream Then
            ' Without the "attachment" token the browser may play the file inline; with it the
            ' browser is asked to save it.
            Response.AddHeader("Content-Disposition", "filename=" & New System.IO.FileInfo(file).Name)
        Else
            Response.AddHeader("Content-Disposition", "attachment;filename=" & New System.IO.FileInfo(file).Name)
        End If
        Dim ChunkSize As Long
        Dim Buffer() As Byte
        Dim FileSize As Long
        Dim FileName As String
        Dim bytesRead As Long
        ChunkSize = 10000
        ReDim Buffer(ChunkSize)
        Dim strFullFileName As String = file
        FileName = Path.GetFileName(strFullFileName)
        ' Unbuffered output sends each flushed chunk straight to the client instead of holding the
        ' whole file in memory.
        Response.BufferOutput = False
        Dim iStream As Stream
        Try
            'Open the stream and read it back.
            iStream = New FileStream(strFullFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            FileSize = iStream.Length
            ' The length header is added only when the size fits in a signed 32-bit integer.
            If FileSize < 2147483647 Then

                Response.AddHeader("Content-length", Convert.ToString(FileSize) + "")
            End If
            While FileSize > 0
                If Response.IsClientConnected Then
                    bytesRead = iStream.Read(Buffer, 0, ChunkSize)
                    Response.OutputStream.Write(Buffer, 0, CType(bytesRead, Integer))
                    Response.Flush()
                    ReDim Buffer(ChunkSize)
                    ' A 25000-byte file loops three times: 10000, 10000, then 5000 bytes.
                    FileSize = FileSize - bytesRead
                Else
                    ' Setting -1 ends the loop once the client disconnects.
                    FileSize = -1
                End If
            End While
            Response.End()
        Catch ex As System.Threading.ThreadAbortException
            ' Raised by Response.End on normal completion; it is rethrown automatically.
        Catch ex As Exception
            Trace.Warn("sendFile", "Error", ex)
        Finally
            If Not IsNothing(iStream) Then
                GC.Collect()
                iStream.Close()
            End If
        End Try
    End Sub
End Class
