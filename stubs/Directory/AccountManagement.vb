' Stand-in for System.DirectoryServices.AccountManagement (not in Mono): the principal classes the
' service calls, over the System.DirectoryServices stand-in (DirectoryServices.vb) and so over the
' directory stand-in. A principal is an entry read from the context's domain; an identity is found
' as AD finds it: by distinguished name, or by sAMAccountName, userPrincipalName, objectSid,
' objectGUID or cn. Enabled is bit 2 of userAccountControl cleared; locked out is a lockoutTime
' other than 0.
Namespace Global.System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Machine = 0
        Domain = 1
        ApplicationDirectory = 2
    End Enum

    Public Enum IdentityType
        SamAccountName = 0
        Name = 1
        UserPrincipalName = 2
        DistinguishedName = 3
        Sid = 4
        Guid = 5
    End Enum

    Public Class PrincipalContext
        Implements IDisposable

        Friend ReadOnly Name As String
        Friend ReadOnly UserName As String
        Friend ReadOnly Password As String

        ''' <summary>
        ''' The contextType argument is ignored in this stub and every context is treated as a
        ''' domain, unlike the library, which uses it to choose between the local machine, a domain
        ''' or an application directory store.
        ''' </summary>
        Public Sub New(contextType As ContextType, name As String, userName As String, password As String)
            Me.Name = name
            Me.UserName = userName
            Me.Password = password
        End Sub

        Friend Function Entry(dn As String) As DirectoryEntry
            Return New DirectoryEntry("LDAP://" & Name & If(dn = "", "", "/" & dn), UserName, Password, AuthenticationTypes.Secure)
        End Function

        ''' <summary>The DN of the one entry of this class with the identity, or Nothing.</summary>
        Friend Function Find(objectClass As String, identityType As IdentityType?, value As String) As String
            If identityType = AccountManagement.IdentityType.DistinguishedName OrElse (identityType Is Nothing AndAlso value.Contains("=")) Then
                Using entry As DirectoryEntry = Me.Entry(value)
                    Return If(entry.Properties("objectClass").Contains(objectClass), value, Nothing)
                End Using
            End If
            Dim escaped As String = value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29")
            Dim names() As String = {"sAMAccountName", "cn", "userPrincipalName", "", "objectSid", "objectGUID"}
            Dim terms As String = If(identityType Is Nothing, String.Join("", names.Where(Function(n) n <> "").Select(Function(n) "(" & n & "=" & escaped & ")")), "(" & names(identityType.Value) & "=" & escaped & ")")
            Using root As DirectoryEntry = Entry(""), searcher As New DirectorySearcher(root) With {.Filter = "(&(objectClass=" & objectClass & ")(|" & terms & "))"}
                searcher.PropertiesToLoad.Add("1.1")
                ' FindOne takes the first match here, so several matching entries give one of
                ' them, unlike the library, whose FindByIdentity throws MultipleMatchesException.
                Dim result As SearchResult = searcher.FindOne()
                Return If(result Is Nothing, Nothing, result.GetDirectoryEntry().DN)
            End Using
        End Function

        ''' <summary>
        ''' Dispose does nothing in this stub, unlike the library, which releases the context's
        ''' connections.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Principal
        Implements IDisposable

        Private ReadOnly entry As DirectoryEntry

        Public ReadOnly Property Context As PrincipalContext

        Friend Sub New(context As PrincipalContext, dn As String)
            Me.Context = context
            entry = context.Entry(dn)
        End Sub

        Friend Function Value(name As String) As String
            Return CStr(entry.Properties(name).Value)
        End Function

        Public ReadOnly Property DistinguishedName As String
            Get
                Return entry.DN
            End Get
        End Property

        Public ReadOnly Property StructuralObjectClass As String
            Get
                Return Value("structuralObjectClass")
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Value("cn")
            End Get
        End Property

        Public ReadOnly Property SamAccountName As String
            Get
                Return Value("sAMAccountName")
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return Value("displayName")
            End Get
        End Property

        Public ReadOnly Property Sid As Security.Principal.SecurityIdentifier
            Get
                Return New Security.Principal.SecurityIdentifier(Value("objectSid"))
            End Get
        End Property

        Public Function GetUnderlyingObject() As Object
            Return entry
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            entry.Dispose()
        End Sub
    End Class

    Public Class GroupPrincipal
        Inherits Principal

        Friend Sub New(context As PrincipalContext, dn As String)
            MyBase.New(context, dn)
        End Sub

        Public Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As GroupPrincipal
            Dim dn As String = context.Find("group", Nothing, identityValue)
            Return If(dn Is Nothing, Nothing, New GroupPrincipal(context, dn))
        End Function

        ''' <summary>The direct members: groups as GroupPrincipal, other entries as UserPrincipal.</summary>
        Public Function GetMembers() As List(Of Principal)
            Dim members As New List(Of Principal)
            For Each dn As String In CType(GetUnderlyingObject(), DirectoryEntry).Properties("member")
                ' Every member that is not a group becomes a UserPrincipal here, unlike the
                ' library, which returns computer accounts as ComputerPrincipal.
                Dim member As New UserPrincipal(Context, dn)
                members.Add(If(member.StructuralObjectClass = "group", New GroupPrincipal(Context, dn), member))
            Next
            Return members
        End Function
    End Class

    Public Class UserPrincipal
        Inherits Principal

        Friend Sub New(context As PrincipalContext, dn As String)
            MyBase.New(context, dn)
        End Sub

        Public Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As UserPrincipal
            Dim dn As String = context.Find("user", Nothing, identityValue)
            Return If(dn Is Nothing, Nothing, New UserPrincipal(context, dn))
        End Function

        Public Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipal
            Dim dn As String = context.Find("user", identityType, identityValue)
            Return If(dn Is Nothing, Nothing, New UserPrincipal(context, dn))
        End Function

        Public ReadOnly Property GivenName As String
            Get
                Return Value("givenName")
            End Get
        End Property

        Public ReadOnly Property Surname As String
            Get
                Return Value("sn")
            End Get
        End Property

        Public ReadOnly Property EmailAddress As String
            Get
                Return Value("mail")
            End Get
        End Property

        Public ReadOnly Property Enabled As Boolean?
            Get
                Return (CInt(Value("userAccountControl")) And 2) = 0
            End Get
        End Property

        Public Function IsAccountLockedOut() As Boolean
            Return CLng(If(Value("lockoutTime"), "0")) <> 0
        End Function
    End Class

End Namespace
