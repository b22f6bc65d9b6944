' Stand-in for System.DirectoryServices.PropertyCollection and PropertyValueCollection off Windows:
' just the members that src/ calls. Names are case-insensitive, as LDAP's are.
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Class PropertyCollection
        Private ReadOnly mValues As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(binding As LdapBinding, loaded As LdapEntry)
            If loaded Is Nothing Then Return
            For Each attribute As LdapAttribute In loaded.getAttributeSet()
                mValues(attribute.Name) = New PropertyValueCollection(attribute.Name, binding.Values(attribute))
            Next
        End Sub

        Public Function Contains(propertyName As String) As Boolean
            Return mValues.ContainsKey(propertyName) AndAlso mValues(propertyName).Count > 0
        End Function

        ''' <summary>A name that the entry does not hold gives an empty collection, to which values can be added.</summary>
        Default Public ReadOnly Property Item(propertyName As String) As PropertyValueCollection
            Get
                If Not mValues.ContainsKey(propertyName) Then mValues(propertyName) = New PropertyValueCollection(propertyName, New List(Of Object))
                Return mValues(propertyName)
            End Get
        End Property

        Public ReadOnly Property PropertyNames As ICollection
            Get
                Return mValues.Values.Where(Function(p) p.Count > 0).Select(Function(p) p.Name).ToList()
            End Get
        End Property

        Friend Function Changed() As IEnumerable(Of PropertyValueCollection)
            Return mValues.Values.Where(Function(p) p.IsChanged)
        End Function
    End Class

    Public Class PropertyValueCollection
        Friend ReadOnly Name As String
        Friend ReadOnly Values As List(Of Object)
        Friend IsChanged As Boolean

        Friend Sub New(name As String, values As List(Of Object))
            Me.Name = name
            Me.Values = values
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Values.Count
            End Get
        End Property

        Default Public Property Item(index As Integer) As Object
            Get
                Return Values(index)
            End Get
            Set(value As Object)
                Values(index) = value
                IsChanged = True
            End Set
        End Property

        Public Function Add(value As Object) As Integer
            Values.Add(value)
            IsChanged = True
            Return Values.Count - 1
        End Function

        ''' <summary>
        ''' Remove is Friend in this stub, while the real PropertyValueCollection.Remove is public.
        ''' It removes only the first value that List.Remove finds equal, and it marks the whole
        ''' property as changed even when no value matched.
        ''' </summary>
        Friend Sub Remove(value As Object)
            Values.Remove(value)
            IsChanged = True
        End Sub

        ''' <summary>Nothing without values, the value itself for one, else an array of them.</summary>
        Public Property Value As Object
            Get
                Return If(Values.Count = 0, Nothing, If(Values.Count = 1, Values(0), Values.ToArray()))
            End Get
            Set(value As Object)
                Values.Clear()
                If value IsNot Nothing Then Values.Add(value)
                IsChanged = True
            End Set
        End Property
    End Class

End Namespace
