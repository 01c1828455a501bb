Imports System.Xml

''' <summary>
''' What every data-provider module in Modules\ implements. The host holds providers as Object and
''' calls these members late-bound.
''' </summary>
Public Interface DataProvider
    ReadOnly Property Version() As Double
    ReadOnly Property ProviderName() As String
    ReadOnly Property ProviderDescription() As String
    ReadOnly Property RequiresLogin() As Boolean
    ReadOnly Property SupportsTitleSearch() As Boolean
    ReadOnly Property SupportsDiscIDSearch() As Boolean
    ReadOnly Property SupportsUINSearch() As Boolean
    ''' <summary>
    ''' Username and password are Optional and default to Nothing, here and in both Retrieve
    ''' functions, so a caller may leave them out; every search and retrieval hands its result back
    ''' as an XmlDocument.
    ''' </summary>
    Function SearchTitle(ByVal strTitle As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument
    Function SearchDiscID(ByVal intId As Integer, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument
    Function SearchUIN(ByVal intUin As Integer, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument
    ''' <summary>
    ''' ProcessCompleted is the one member that can be both read and set; the percentage beside it
    ''' is a whole number.
    ''' </summary>
    Property ProcessCompleted() As Boolean
    ReadOnly Property ProcessCompletePercentage() As Integer
    ReadOnly Property CurrentProcessDescription() As String
    Function RetrieveTitle(ByVal strIdentifier As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument
    ''' <summary>
    ''' Each Release call takes the same String identifier that the matching Retrieve call takes,
    ''' and returns nothing.
    ''' </summary>
    Sub ReleaseTitle(ByVal strIdentifier As String)
    Function RetrievePerson(ByVal strIdentifier As String, Optional ByVal strUsername As String = Nothing, Optional ByVal strPassword As String = Nothing) As XmlDocument
    Sub ReleasePerson(ByVal strIdentifier As String)
    ''' <summary>
    ''' TemporaryStorage can only be assigned; nothing in this interface reads it back.
    ''' </summary>
    WriteOnly Property TemporaryStorage() As String
    ReadOnly Property LastError() As String
End Interface
