#Region "Imports"

Imports ADODB
Imports BelneBex.Collection.BusinessEntities
Imports System.Threading
Imports System.Management
Imports System.Net.Mail
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports BelneBex.Utilities
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

#End Region

Partial Public Class Collection

#Region "Custom thread arguments classes"
    ''' <summary>
    ''' Within this class are the variables used in the thread sub LoadDataProviderDataThread
    ''' to load details of titles such as IMDB ID and Amazon ID where required.
    ''' </summary>
    Private Class LoadDataThreadArguments
        Public objDataProvider As Object
        Public strIdentifier As String
        Public xmlDocument As New System.Xml.XmlDocument
        ''' <summary>
        ''' Set objDataProvider and strIdentifier before running Start on a thread, and read
        ''' xmlDocument only after that thread finishes.
        ''' </summary>
        Public Sub Start()
            ' objDataProvider is typed as Object, so RetrieveTitle is bound at run time and
            ' throws if the provider lacks that member.
            xmlDocument = objDataProvider.RetrieveTitle(strIdentifier)
        End Sub
    End Class
#End Region

End Class
