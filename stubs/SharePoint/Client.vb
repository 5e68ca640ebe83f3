' Stand-in for the SharePoint client object model (CSOM, Microsoft.SharePoint.Client) as
' TemplateFileManager uses it. A site is a local folder: the environment variable
' GARBEBEX_SHAREPOINT_ROOT names the root, and the path of a site URL maps below it
' (https://host/sites/pwa -> <root>/sites/pwa); a document library is the folder named by its title.
' As in CSOM, calls on client objects are queued and run by ExecuteQuery, and a file's properties
' can be read once Load and ExecuteQuery have fetched them. A check-out is the file
' "<file>.checkout" next to the file (holding the user name); check-ins are logged to "<file>.history".
' Credentials are accepted as given; their user name is the one that checks out and in.

Imports System.Linq.Expressions
Imports System.Net
Imports System.Security

Namespace Global.Microsoft.SharePoint.Client

    Public Enum CheckOutType
        Online = 0
        None = 2
    End Enum

    Public Enum CheckinType
        MajorCheckIn = 1
    End Enum

    ''' <summary>Raised when the site cannot be reached.</summary>
    Public Class ClientRequestException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SharePointOnlineCredentials
        Implements ICredentials

        Private ReadOnly _credential As NetworkCredential

        Public Sub New(username As String, password As SecureString)
            _credential = New NetworkCredential(username, password)
        End Sub

        Public Function GetCredential(uri As Uri, authType As String) As NetworkCredential Implements ICredentials.GetCredential
            Return _credential
        End Function
    End Class

    Public Class ClientContext
        Implements IDisposable

        Private Const RootVariable As String = "GARBEBEX_SHAREPOINT_ROOT"
        Private ReadOnly _url As String
        Private ReadOnly _pending As New List(Of Action)
        Friend ReadOnly SitePath As String

        Public Property Credentials As ICredentials
        Public ReadOnly Property Web As Web

        Public Sub New(webFullUrl As String)
            _url = webFullUrl
            SitePath = Uri.UnescapeDataString(New Uri(webFullUrl).AbsolutePath).TrimEnd("/"c)
            Web = New Web(Me)
        End Sub

        ''' <summary>The local path of a server-relative URL.</summary>
        Friend Shared Function LocalPath(serverRelativeUrl As String) As String
            Return Path.Combine(If(Environment.GetEnvironmentVariable(RootVariable), ""), serverRelativeUrl.TrimStart("/"c))
        End Function

        Friend ReadOnly Property UserName As String
            Get
                Return If(Credentials?.GetCredential(New Uri(_url), "")?.UserName, Environment.UserName)
            End Get
        End Property

        Friend Sub Enqueue(action As Action)
            _pending.Add(action)
        End Sub

        ''' <summary>Queues fetching the named properties (all of them when none are named).</summary>
        Public Sub Load(Of T As ClientObject)(clientObject As T, ParamArray retrievals As Expression(Of Func(Of T, Object))())
            Dim names = retrievals.Select(Function(r) MemberName(r.Body)).ToList()
            _pending.Add(Sub() clientObject.Fetch(names))
        End Sub

        Private Shared Function MemberName(body As Expression) As String
            Dim convert = TryCast(body, UnaryExpression)
            Return CType(If(convert IsNot Nothing, convert.Operand, body), MemberExpression).Member.Name
        End Function

        Friend Sub EnsureSite()
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable(RootVariable)) OrElse Not Directory.Exists(LocalPath(SitePath)) Then
                Throw New ClientRequestException("Cannot contact site at the specified URL " & _url & ".")
            End If
        End Sub

        Public Sub ExecuteQuery()
            EnsureSite()
            Dim actions = _pending.ToList()
            _pending.Clear()
            For Each action In actions
                action()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _pending.Clear()
        End Sub
    End Class

    Public MustInherit Class ClientObject
        Protected ReadOnly Context As ClientContext

        Protected Sub New(context As ClientContext)
            Me.Context = context
        End Sub

        Friend MustOverride Sub Fetch(names As IList(Of String))

        ''' <summary>What CSOM throws when a property is read before Load and ExecuteQuery fetched it.</summary>
        Protected Shared Function NotLoaded(name As String) As InvalidOperationException
            Return New InvalidOperationException("The property or field '" & name & "' has not been initialized. It has not been requested or the request has not been executed.")
        End Function
    End Class

    Public Class Web
        Public ReadOnly Property Lists As ListCollection

        Friend Sub New(context As ClientContext)
            Lists = New ListCollection(context)
        End Sub
    End Class

    Public Class ListCollection
        Private ReadOnly _context As ClientContext

        Friend Sub New(context As ClientContext)
            _context = context
        End Sub

        Public Function GetByTitle(title As String) As List
            Return New List(_context, _context.SitePath & "/" & title)
        End Function
    End Class

    Public Class List
        Public ReadOnly Property RootFolder As Folder

        Friend Sub New(context As ClientContext, serverRelativeUrl As String)
            RootFolder = New Folder(context, serverRelativeUrl)
        End Sub
    End Class

    Public Class Folder
        Public ReadOnly Property Files As FileCollection

        Friend Sub New(context As ClientContext, serverRelativeUrl As String)
            Files = New FileCollection(context, serverRelativeUrl)
        End Sub
    End Class

    Public Class FileCollection
        Private ReadOnly _context As ClientContext
        Private ReadOnly _folderUrl As String

        Friend Sub New(context As ClientContext, folderUrl As String)
            _context = context
            _folderUrl = folderUrl
        End Sub

        ''' <summary>A file of this folder by its URL relative to the folder.</summary>
        Public Function GetByUrl(url As String) As File
            Return New File(_context, _folderUrl & "/" & url)
        End Function

        ''' <summary>Queues writing the content under the given URL relative to the folder, replacing any file there (the caller sets Overwrite).</summary>
        Public Function Add(parameters As FileCreationInformation) As File
            Dim target = GetByUrl(parameters.Url)
            Dim content = parameters.Content
            _context.Enqueue(Sub() target.Write(content))
            Return target
        End Function
    End Class

    Public Class FileCreationInformation
        Public Property Content As Byte()
        Public Property Url As String
        Public Property Overwrite As Boolean
    End Class

    Public Class FileInformation
        Public ReadOnly Property Stream As Stream

        Friend Sub New(stream As Stream)
            Me.Stream = stream
        End Sub
    End Class

    ''' <summary>The user holding a file's check-out; Title is Nothing when nobody does.</summary>
    Public Class User
        Inherits ClientObject

        Private ReadOnly _checkOutFile As String
        Private _loaded As Boolean
        Private _title As String

        Friend Sub New(context As ClientContext, checkOutFile As String)
            MyBase.New(context)
            _checkOutFile = checkOutFile
        End Sub

        Public ReadOnly Property Title As String
            Get
                If Not _loaded Then Throw NotLoaded(NameOf(Title))
                Return _title
            End Get
        End Property

        Friend Overrides Sub Fetch(names As IList(Of String))
            _title = If(IO.File.Exists(_checkOutFile), IO.File.ReadAllText(_checkOutFile), Nothing)
            _loaded = True
        End Sub
    End Class

    Public Class File
        Inherits ClientObject

        Private ReadOnly _url As String
        Private ReadOnly _loaded As New Dictionary(Of String, Object)
        Private _checkedOutBy As User

        Friend Sub New(context As ClientContext, serverRelativeUrl As String)
            MyBase.New(context)
            _url = serverRelativeUrl
        End Sub

        Private ReadOnly Property LocalFile As String
            Get
                Return ClientContext.LocalPath(_url)
            End Get
        End Property

        Private ReadOnly Property CheckOutFile As String
            Get
                Return LocalFile & ".checkout"
            End Get
        End Property

        Public ReadOnly Property TimeLastModified As Date
            Get
                Return CDate(Loaded(NameOf(TimeLastModified)))
            End Get
        End Property

        Public ReadOnly Property CheckOutType As CheckOutType
            Get
                Return CType(Loaded(NameOf(CheckOutType)), CheckOutType)
            End Get
        End Property

        Public ReadOnly Property ServerRelativeUrl As String
            Get
                Return CStr(Loaded(NameOf(ServerRelativeUrl)))
            End Get
        End Property

        ''' <summary>The user holding the check-out, one object per file, read once loaded.</summary>
        Public ReadOnly Property CheckedOutByUser As User
            Get
                If _checkedOutBy Is Nothing Then _checkedOutBy = New User(Context, CheckOutFile)
                Return _checkedOutBy
            End Get
        End Property

        Private Function Loaded(name As String) As Object
            Dim value As Object = Nothing
            If Not _loaded.TryGetValue(name, value) Then
                Throw NotLoaded(name)
            End If
            Return value
        End Function

        Friend Overrides Sub Fetch(names As IList(Of String))
            If Not IO.File.Exists(LocalFile) Then
                Throw New FileNotFoundException("File Not Found.", _url)
            End If
            Dim values As New Dictionary(Of String, Object) From {
                {NameOf(TimeLastModified), IO.File.GetLastWriteTimeUtc(LocalFile)},
                {NameOf(CheckOutType), If(IO.File.Exists(CheckOutFile), CheckOutType.Online, CheckOutType.None)},
                {NameOf(ServerRelativeUrl), _url}}
            For Each pair In values
                If names.Count = 0 OrElse names.Contains(pair.Key) Then _loaded(pair.Key) = pair.Value
            Next
        End Sub

        Friend Sub Write(content As Byte())
            IO.File.WriteAllBytes(LocalFile, content)
        End Sub

        Public Sub CheckOut()
            Context.Enqueue(Sub() IO.File.WriteAllText(CheckOutFile, Context.UserName))
        End Sub

        Public Sub UndoCheckOut()
            Context.Enqueue(Sub() IO.File.Delete(CheckOutFile))
        End Sub

        Public Sub CheckIn(comment As String, checkInType As CheckinType)
            Context.Enqueue(Sub()
                                IO.File.Delete(CheckOutFile)
                                IO.File.AppendAllText(LocalFile & ".history", String.Join(vbTab, Date.UtcNow.ToString("o"), Context.UserName, checkInType, comment) & Environment.NewLine)
                            End Sub)
        End Sub

        ''' <summary>Reads the file at once, outside the query queue, as CSOM does over HTTP.</summary>
        Public Shared Function OpenBinaryDirect(context As ClientContext, serverRelativeUrl As String) As FileInformation
            context.EnsureSite()
            Return New FileInformation(New MemoryStream(IO.File.ReadAllBytes(ClientContext.LocalPath(serverRelativeUrl))))
        End Function
    End Class

End Namespace
