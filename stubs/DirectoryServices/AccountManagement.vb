' Stand-in for System.DirectoryServices.AccountManagement off Windows, where Mono has none: just the
' members that src/ calls, working through the System.DirectoryServices stand-in beside it.
Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Domain = 1
    End Enum

    Public Enum IdentityType
        Guid = 5
    End Enum

    Public Class MultipleMatchesException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PrincipalContext
        Implements IDisposable

        Private ReadOnly mRoot As DirectoryEntry

        ''' <summary>Binds with the credentials to the controller of the domain that name gives.</summary>
        Public Sub New(contextType As ContextType, name As String, userName As String, password As String)
            mRoot = New DirectoryEntry("LDAP://" & name, userName, password)
            mRoot.Binding()
        End Sub

        ''' <summary>The one object in the domain that the filter matches; Nothing when none matches.</summary>
        Friend Function FindOne(filter As String) As DirectoryEntry
            Dim found = New DirectorySearcher(mRoot, filter, {"distinguishedName"}).FindAll().Cast(Of SearchResult)().ToList()
            If found.Count > 1 Then Throw New MultipleMatchesException($"Several principals match {filter}.")
            Return found.FirstOrDefault()?.GetDirectoryEntry()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mRoot.Close()
        End Sub
    End Class

    Public Class GroupPrincipal
        Private ReadOnly mEntry As DirectoryEntry

        Private Sub New(entry As DirectoryEntry)
            mEntry = entry
            Members = New PrincipalCollection(entry.Properties("member"))
        End Sub

        Public ReadOnly Property Members As PrincipalCollection

        ''' <summary>The group whose sAMAccountName, name or distinguished name is identityValue.</summary>
        Public Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As GroupPrincipal
            Dim value = LdapBinding.EscapeFilter(identityValue)
            Dim entry = context.FindOne($"(&(objectClass=group)(|(sAMAccountName={value})(name={value})(distinguishedName={value})))")
            Return If(entry Is Nothing, Nothing, New GroupPrincipal(entry))
        End Function

        ''' <summary>Writes the staged member changes.</summary>
        Public Sub Save()
            mEntry.CommitChanges()
        End Sub
    End Class

    Public Class PrincipalCollection
        Private ReadOnly mMember As PropertyValueCollection

        Friend Sub New(member As PropertyValueCollection)
            mMember = member
        End Sub

        ''' <summary>Stages the principal as a member; one that is already in throws.</summary>
        Public Sub Add(context As PrincipalContext, identityType As IdentityType, identityValue As String)
            Dim dn = Find(context, identityValue)
            If Position(dn) >= 0 Then Throw New InvalidOperationException("The principal already occurs in the collection.")
            mMember.Add(dn)
        End Sub

        ''' <summary>Stages the principal's removal; False when it is no member.</summary>
        Public Function Remove(context As PrincipalContext, identityType As IdentityType, identityValue As String) As Boolean
            Dim index = Position(Find(context, identityValue))
            If index < 0 Then Return False
            mMember.Remove(mMember(index))
            Return True
        End Function

        Private Function Find(context As PrincipalContext, guidValue As String) As String
            Dim principal = context.FindOne($"(objectGUID={LdapBinding.EscapeFilter(New Guid(guidValue).ToByteArray())})")
            If principal Is Nothing Then Throw New InvalidOperationException($"No principal matching {guidValue} was found.")
            Return principal.DistinguishedName
        End Function

        Private Function Position(dn As String) As Integer
            Return mMember.Values.FindIndex(Function(m) String.Equals(CStr(m), dn, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
