' Stand-in for System.DirectoryServices.DirectorySearcher, SearchResultCollection and SearchResult off
' Windows: just the members that src/ calls, handed on to Novell.Directory.Ldap.
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Class DirectorySearcher
        Private ReadOnly mSearchRoot As DirectoryEntry
        Private ReadOnly mFilter As String
        Private ReadOnly mPropertiesToLoad As String()

        Public Sub New(searchRoot As DirectoryEntry, filter As String, propertiesToLoad As String())
            mSearchRoot = searchRoot
            mFilter = filter
            mPropertiesToLoad = propertiesToLoad
        End Sub

        ''' <summary>Every match in the subtree below the search root.</summary>
        Public Function FindAll() As SearchResultCollection
            Dim found = mSearchRoot.Binding().Search(mSearchRoot.DistinguishedName, LdapConnection.SCOPE_SUB, mFilter, mPropertiesToLoad)
            ' Each match keeps only its DN, so the values propertiesToLoad asked for are dropped
            ' here; the real SearchResult carries them in Properties.
            Return New SearchResultCollection(found.Select(Function(e) New SearchResult(mSearchRoot, e.DN)).ToList())
        End Function
    End Class

    Public Class SearchResultCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly mResults As List(Of SearchResult)

        Friend Sub New(results As List(Of SearchResult))
            mResults = results
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mResults.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResult
        Private ReadOnly mSearchRoot As DirectoryEntry
        Private ReadOnly mDN As String

        Friend Sub New(searchRoot As DirectoryEntry, dn As String)
            mSearchRoot = searchRoot
            mDN = dn
        End Sub

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return mSearchRoot.Relative(mDN)
        End Function
    End Class

End Namespace
