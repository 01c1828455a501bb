Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.ComponentModel
''' <summary>
''' Loads the localized string table into application state at the start of each request. It picks a
''' region-specific XML file and falls back to the US one when that file is absent. Because the
''' "strings" entry is set to Nothing just before it is tested, the file is read again on every
''' request instead of being kept between requests. The other application and session event handlers
''' are empty.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
        Application.Item("strings") = Nothing
        If Application.Item("strings") Is Nothing Then
            Dim xdoc As System.Xml.XmlDocument
            Dim region As String = ""
            ' A non-empty override_region setting wins. Otherwise the current culture's region
            ' supplies a two-letter code, so a region of DE leads to the file name strings-DE.xml.
            If System.Configuration.ConfigurationSettings.AppSettings.Item("override_region") <> "" Then
                region = System.Configuration.ConfigurationSettings.AppSettings.Item("override_region")
            Else
                region = System.Globalization.RegionInfo.CurrentRegion.TwoLetterISORegionName
            End If
            ' When the mapped folder of the request contains "mobile", the string files are read
            ' from the parent folder instead of the current one.
            If Server.MapPath("./").IndexOf("mobile") > -1 Then
                If File.Exists(Server.MapPath("../strings-" & region & ".xml")) Then
                    xdoc = New System.Xml.XmlDocument
                    xdoc.Load(Server.MapPath("../strings-" & region & ".xml"))
                    Application.Item("strings") = xdoc
                Else
                    xdoc = New System.Xml.XmlDocument
                    ' A region without its own file falls back to strings-us.xml. If that file is
                    ' also missing, Load throws and the request fails.
                    xdoc.Load(Server.MapPath("../strings-us.xml"))
                    Application.Item("strings") = xdoc
                End If
            Else
                If File.Exists(Server.MapPath("strings-" & region & ".xml")) Then
                    xdoc = New System.Xml.XmlDocument
                    xdoc.Load(Server.MapPath("strings-" & region & ".xml"))
                    Application.Item("strings") = xdoc
                Else
                    xdoc = New System.Xml.XmlDocument
                    xdoc.Load(Server.MapPath("strings-us.xml"))
                    Application.Item("strings") = xdoc
                End If
            End If
        End If
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the user
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
    End Sub

End Class
