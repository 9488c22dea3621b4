' Stand-in for System.DirectoryServices (Active Directory through ADSI): Mono's own throws on
' DirectoryEntry.Invoke("SetPassword") and does not bind as AD does. These classes keep only the
' members the service calls and hand the LDAP work to Novell.Directory.Ldap (ships with Mono), against
' the directory stand-in (stubs/directory.sh). As AD does: a bind name in DOMAIN\user or
' user@domain form is found by sAMAccountName or userPrincipalName and bound as its DN; a path
' "LDAP://<server>" with no DN means the server's naming context; <server> is host[:port] or a
' domain's DNS name that a server already reached serves (its naming context DC=a,DC=b is a.b).
' SetPassword replaces the entry's userPassword.

Namespace Global.System.DirectoryServices

    Public Enum AuthenticationTypes
        None = 0
        Secure = 1
    End Enum

    Public Enum SearchScope
        Base = 0
        OneLevel = 1
        Subtree = 2
    End Enum

    ''' <summary>The values of one attribute: Value is Nothing, the single value, or all of them.</summary>
    Public Class PropertyValueCollection
        Inherits Collection(Of Object)

        Public ReadOnly Property Value As Object
            Get
                If Count = 0 Then Return Nothing
                If Count = 1 Then Return Item(0)
                Return Me.ToArray()
            End Get
        End Property
    End Class

    ''' <summary>Attributes by name (any case); a missing one gives an empty collection.</summary>
    Public Class PropertyCollection
        Private ReadOnly values As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(entry As Novell.Directory.Ldap.LdapEntry)
            For Each attribute As Novell.Directory.Ldap.LdapAttribute In entry.getAttributeSet()
                Dim list As New PropertyValueCollection()
                For Each text As String In attribute.StringValueArray
                    list.Add(text)
                Next
                values(attribute.Name.ToLower()) = list
            Next
        End Sub

        Default Public ReadOnly Property Item(name As String) As PropertyValueCollection
            Get
                Return If(values.ContainsKey(name), values(name), New PropertyValueCollection())
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return values.ContainsKey(name)
        End Function

        Public ReadOnly Property PropertyNames As ICollection
            Get
                Return values.Keys
            End Get
        End Property
    End Class

    Public Class ResultPropertyCollection
        Inherits PropertyCollection

        Friend Sub New(entry As Novell.Directory.Ldap.LdapEntry)
            MyBase.New(entry)
        End Sub
    End Class

    Public Class DirectoryEntry
        Implements IDisposable

        Friend ReadOnly Server As String
        Friend ReadOnly UserName As String
        Friend ReadOnly Password As String
        Friend DN As String
        Private loaded As PropertyCollection

        Public Property AuthenticationType As AuthenticationTypes

        Public Sub New(path As String)
            Me.New(path, Nothing, Nothing, AuthenticationTypes.Secure)
        End Sub

        Public Sub New(path As String, username As String, password As String, authenticationType As AuthenticationTypes)
            Dim rest As String = path.Substring(path.IndexOf("://") + 3)
            Dim slash As Integer = rest.IndexOf("/"c)
            Server = If(slash < 0, rest, rest.Substring(0, slash))
            DN = If(slash < 0, "", rest.Substring(slash + 1))
            Me.UserName = username
            Me.Password = password
            Me.AuthenticationType = authenticationType
        End Sub

        ' Domain names (DNS form) to the servers that hold them, learnt from each server reached.
        Private Shared ReadOnly servers As New Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Connections by server and user, kept for the life of the process and made anew only when
        ' found closed: a Disconnect races Novell's reader thread, whose exception ends the process.
        Private Shared ReadOnly connections As New Dictionary(Of String, Novell.Directory.Ldap.LdapConnection)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Binds as AD does (an empty DN becomes the naming context) on the connection kept for the
        ''' server and user, and does the work on it.
        ''' </summary>
        Friend Function Run(Of T)(work As Func(Of Novell.Directory.Ldap.LdapConnection, T)) As T
            Dim address As String = If(servers.ContainsKey(Server), servers(Server), Server)
            SyncLock connections
                Dim opened As Novell.Directory.Ldap.LdapConnection = Nothing
                If Not connections.TryGetValue(address & "|" & UserName, opened) OrElse Not opened.Connected Then
                    Dim parts() As String = address.Split(":"c)
                    opened = New Novell.Directory.Ldap.LdapConnection()
                    opened.Connect(parts(0), If(parts.Length > 1, CInt(parts(1)), 389))
                    connections(address & "|" & UserName) = opened
                End If
                Dim root As Novell.Directory.Ldap.LdapEntry = Search(opened, "", 0, "(objectClass=*)", {"namingContexts"})(0)
                Dim context As String = root.getAttribute("namingContexts").StringValue
                servers(String.Join(".", context.Split(","c).Select(Function(part) part.Substring(part.IndexOf("="c) + 1)))) = address
                If DN = "" Then DN = context
                If Not String.IsNullOrEmpty(UserName) Then
                    Dim bindDN As String = UserName
                    If UserName.Contains("\") Or UserName.Contains("@") Then
                        Dim filter As String = If(UserName.Contains("\"), "(sAMAccountName=" & UserName.Split("\"c)(1) & ")", "(userPrincipalName=" & UserName & ")")
                        Dim found As List(Of Novell.Directory.Ldap.LdapEntry) = Search(opened, context, 2, filter, {"1.1"})
                        If found.Count = 0 Then Throw New Runtime.InteropServices.COMException("The user name or password is incorrect.", &H8007052E)
                        bindDN = found(0).DN
                    End If
                    opened.Bind(3, bindDN, Password)
                End If
                Return work(opened)
            End SyncLock
        End Function

        Friend Shared Function Search(connection As Novell.Directory.Ldap.LdapConnection, base As String, scope As Integer, filter As String, attributes() As String) As List(Of Novell.Directory.Ldap.LdapEntry)
            Dim found As New List(Of Novell.Directory.Ldap.LdapEntry)
            Dim results = connection.Search(base, scope, filter, attributes, False, New Novell.Directory.Ldap.LdapSearchConstraints() With {.MaxResults = 0})
            While results.hasMore()
                found.Add(results.next())
            End While
            Return found
        End Function

        Public ReadOnly Property Properties As PropertyCollection
            Get
                If loaded Is Nothing Then loaded = Run(Function(connection) New PropertyCollection(Search(connection, DN, 0, "(objectClass=*)", {"*", "memberOf", "structuralObjectClass"})(0)))
                Return loaded
            End Get
        End Property

        ''' <summary>The entry's path, its DN as AD gives it (slapd lower-cases the attribute names).</summary>
        Public ReadOnly Property Path As String
            Get
                Return "LDAP://" & Server & If(DN = "", "", "/" & Text.RegularExpressions.Regex.Replace(DN, "(^|,)(\w+)=", Function(m) m.Groups(1).Value & m.Groups(2).Value.ToUpper() & "="))
            End Get
        End Property

        ''' <summary>The entry's relative name as AD gives it, e.g. "CN=WEB01".</summary>
        Public ReadOnly Property Name As String
            Get
                If DN = "" Then Run(Function(connection) DN)
                Dim first As String = DN.Split(","c)(0)
                Return first.Substring(0, first.IndexOf("="c)).ToUpper() & first.Substring(first.IndexOf("="c))
            End Get
        End Property

        Public ReadOnly Property NativeGuid As String
            Get
                Return CStr(Properties("objectGUID").Value)
            End Get
        End Property

        Public Function Invoke(methodName As String, ParamArray args() As Object) As Object
            If methodName <> "SetPassword" Then Throw New NotSupportedException(methodName)
            Dim password As Object = If(TypeOf args(0) Is Object(), CType(args(0), Object())(0), args(0))
            Return Run(Of Object)(Function(connection)
                                      connection.Modify(DN, New Novell.Directory.Ldap.LdapModification(Novell.Directory.Ldap.LdapModification.REPLACE, New Novell.Directory.Ldap.LdapAttribute("userPassword", CStr(password))))
                                      Return Nothing
                                  End Function)
        End Function

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResult
        Private ReadOnly root As DirectoryEntry
        Private ReadOnly DN As String

        Public ReadOnly Properties As ResultPropertyCollection

        Friend Sub New(root As DirectoryEntry, entry As Novell.Directory.Ldap.LdapEntry)
            Me.root = root
            DN = entry.DN
            Properties = New ResultPropertyCollection(entry)
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry("LDAP://" & root.Server & "/" & DN, root.UserName, root.Password, root.AuthenticationType)
        End Function
    End Class

    Public Class SearchResultCollection
        Inherits Collection(Of SearchResult)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DirectorySearcher
        Implements IDisposable

        Private ReadOnly root As DirectoryEntry

        Public Property Filter As String = "(objectClass=*)"
        Public Property SearchScope As SearchScope = SearchScope.Subtree
        Public Property SizeLimit As Integer
        Public Property PageSize As Integer
        Public Property ServerTimeLimit As TimeSpan = TimeSpan.FromSeconds(-1)
        Public ReadOnly Property PropertiesToLoad As New Specialized.StringCollection()

        Public Sub New(searchRoot As DirectoryEntry)
            root = searchRoot
        End Sub

        ''' <summary>Searches below the root entry; AD's tolerance of spaces between terms is kept.</summary>
        Public Function FindAll() As SearchResultCollection
            Dim names() As String = If(PropertiesToLoad.Count = 0, Nothing, PropertiesToLoad.Cast(Of String)().ToArray())
            Dim results As New SearchResultCollection()
            For Each entry As Novell.Directory.Ldap.LdapEntry In root.Run(Function(connection) DirectoryEntry.Search(connection, root.DN, CInt(SearchScope), Text.RegularExpressions.Regex.Replace(Filter, "\)\s+\(", ")("), names))
                results.Add(New SearchResult(root, entry))
            Next
            Return results
        End Function

        Public Function FindOne() As SearchResult
            Dim results As SearchResultCollection = FindAll()
            Return If(results.Count = 0, Nothing, results(0))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
