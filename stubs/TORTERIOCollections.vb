' Stand-in for the maker's library TORTERIO.TORTERIOCollections: an ArrayList whose entries also
' have a string key, and a string dictionary.
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Runtime.Serialization

Namespace TORTERIO.TORTERIOCollections

    ''' <summary>
    ''' Keeps the order of an ArrayList and an index from key to entry beside it. For Each yields
    ''' the entries, not the keys. A key may be used once; Add throws on a key already present.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOHashArrayList
        Inherits ArrayList

        ''' <summary>
        ''' Saved as two arrays and built again on first use, so a loaded list can be searched
        ''' before the formatter's deserialization callbacks have run.
        ''' </summary>
        <NonSerialized()> Private pIndex As Hashtable
        Private pSavedKeys() As Object
        Private pSavedValues() As Object
        Private pSorted As Boolean

        Private ReadOnly Property Index() As Hashtable
            Get
                If pIndex Is Nothing Then
                    pIndex = New Hashtable()
                    If pSavedKeys IsNot Nothing Then
                        For i As Integer = 0 To pSavedKeys.Length - 1
                            pIndex.Add(pSavedKeys(i), pSavedValues(i))
                        Next
                    End If
                End If
                Return pIndex
            End Get
        End Property

        <OnSerializing()>
        Private Sub SaveIndex(ByVal context As StreamingContext)
            pSavedKeys = New Object(Index.Count - 1) {}
            pSavedValues = New Object(Index.Count - 1) {}
            Index.Keys.CopyTo(pSavedKeys, 0)
            Index.Values.CopyTo(pSavedValues, 0)
        End Sub

        Public Overloads Sub Add(ByVal value As Object, ByVal key As String)
            ' The index throws first on a repeated key, so the list is left unchanged.
            Index.Add(key, value)
            MyBase.Add(value)
        End Sub

        Public Function ContainsKey(ByVal key As String) As Boolean
            Return key IsNot Nothing AndAlso Index.ContainsKey(key)
        End Function

        ''' <summary>
        ''' The entry stored under key, or Nothing for an unknown key.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal key As String) As Object
            Get
                If key Is Nothing Then Return Nothing
                Return Index(key)
            End Get
        End Property

        ''' <summary>
        ''' Removes the entry stored under key. An unknown key changes nothing.
        ''' </summary>
        Public Overloads Sub Remove(ByVal key As String)
            If key Is Nothing OrElse Not Index.ContainsKey(key) Then Exit Sub
            Dim tValue As Object = Index(key)
            Index.Remove(key)
            MyBase.Remove(tValue)
        End Sub

        Public Overrides Sub Remove(ByVal obj As Object)
            MyBase.Remove(obj)
            RemoveKeysOf(obj)
        End Sub

        Public Overrides Sub Clear()
            MyBase.Clear()
            Index.Clear()
        End Sub

        ''' <summary>
        ''' Marks whether the entries are in sorted order; Sort leaves the keys as they are.
        ''' </summary>
        Public Property Sorted() As Boolean
            Get
                Return pSorted
            End Get
            Set(ByVal value As Boolean)
                pSorted = value
            End Set
        End Property

        Private Sub RemoveKeysOf(ByVal value As Object)
            If MyBase.Contains(value) Then Exit Sub
            Dim tKeys As New ArrayList()
            For Each tEntry As DictionaryEntry In Index
                If Object.Equals(tEntry.Value, value) Then tKeys.Add(tEntry.Key)
            Next
            For Each tKey As Object In tKeys
                Index.Remove(tKey)
            Next
        End Sub

    End Class

    <Serializable()>
    Public Class TORTERIOStringDictonary
        Inherits StringDictionary
    End Class

End Namespace
