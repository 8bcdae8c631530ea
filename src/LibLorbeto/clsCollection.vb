Namespace Global.LibLorbeto
    ''' <summary>
    ''' An ordered collection whose items may also carry a unique string key. An empty key means
    ''' the item has none.
    ''' </summary>
    Public Class clsCollection(Of T)
        Implements IEnumerable(Of T)

        Private mvarItems As New List(Of T)
        ''' <summary>Parallel to mvarItems; "" where an item has no key.</summary>
        Private mvarKeys As New List(Of String)

        ''' <summary>
        ''' Inserts before Before or after After when one is given and present, otherwise appends.
        ''' Returns False when the key is already present.
        ''' </summary>
        Public Overridable Function Add(ByVal Item As T, Optional ByVal Key As String = "", Optional ByVal Before As T = Nothing, Optional ByVal After As T = Nothing) As Boolean
            ' Nothing is stored as "", so mvarKeys never holds Nothing and the empty-key check in
            ' IndexOfKey covers both cases.
            If Key Is Nothing Then Key = ""
            ' Only non-empty keys must be unique; any number of items may carry "" (no key)
            ' without clashing.
            If Key.Length > 0 AndAlso ContainsKey(Key) Then Return False

            ' Before wins over After when both are given and present, and an anchor that is not in
            ' the list falls back to appending. For example, with items A, B, C and After:=A,
            ' Position becomes 1 and the new item sits between A and B.
            Dim Position As Integer = mvarItems.Count
            If Before IsNot Nothing AndAlso mvarItems.Contains(Before) Then
                Position = mvarItems.IndexOf(Before)
            ElseIf After IsNot Nothing AndAlso mvarItems.Contains(After) Then
                Position = mvarItems.IndexOf(After) + 1
            End If

            ' Both lists are inserted into at the same index, so an item's key always sits at the
            ' item's own position; every removal below keeps this too.
            mvarItems.Insert(Position, Item)
            mvarKeys.Insert(Position, Key)
            Return True
        End Function

        ''' <summary>Throws when the index is out of range.</summary>
        Public ReadOnly Property Item(ByVal Index As Integer) As T
            Get
                Return mvarItems(Index)
            End Get
        End Property

        ''' <summary>Throws when the key is absent.</summary>
        Public ReadOnly Property Item(ByVal Key As String) As T
            Get
                Dim Index As Integer = IndexOfKey(Key)
                If Index < 0 Then Throw New KeyNotFoundException("Key not present: " & Key)
                Return mvarItems(Index)
            End Get
        End Property

        ''' <summary>
        ''' Unlike Item(Index), this returns Nothing (T's default) when out of range instead of
        ''' throwing.
        ''' </summary>
        Public Function ByIndex(ByVal Index As Integer) As T
            If Index < 0 Or Index >= mvarItems.Count Then Return Nothing
            Return mvarItems(Index)
        End Function

        Public Function ByKey(ByVal Key As String) As T
            Dim Index As Integer = IndexOfKey(Key)
            If Index < 0 Then Return Nothing
            Return mvarItems(Index)
        End Function

        Public Function Contains(ByVal Key As String) As Boolean
            Return IndexOfKey(Key) >= 0
        End Function

        Public Function ContainsKey(ByVal Key As String) As Boolean
            Return Contains(Key)
        End Function

        ''' <summary>
        ''' Only the first occurrence of an item that appears more than once is removed; an absent
        ''' item gives index -1, so RemoveAt returns False and nothing changes.
        ''' </summary>
        Public Function Remove(ByVal Item As T) As Boolean
            Return RemoveAt(IndexOfItem(Item))
        End Function

        Public Function Remove(ByVal Key As String) As Boolean
            Return RemoveAt(IndexOfKey(Key))
        End Function

        Private Function RemoveAt(ByVal Index As Integer) As Boolean
            If Index < 0 Then Return False
            mvarItems.RemoveAt(Index)
            mvarKeys.RemoveAt(Index)
            Return True
        End Function

        Public Function IndexOfItem(ByVal Item As T) As Integer
            Return mvarItems.IndexOf(Item)
        End Function

        ''' <summary>
        ''' Keyless items store "" in mvarKeys, so this guard keeps "" and Nothing from ever
        ''' matching; without it ByKey("") would return the first keyless item. The match is
        ''' case-sensitive.
        ''' </summary>
        Public Function IndexOfKey(ByVal Key As String) As Integer
            If String.IsNullOrEmpty(Key) Then Return -1
            Return mvarKeys.IndexOf(Key)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mvarItems.Count
            End Get
        End Property

        Public Sub Clear()
            mvarItems.Clear()
            mvarKeys.Clear()
        End Sub

        ''' <summary>
        ''' The items are enumerated in list order; changing the collection inside a For Each makes
        ''' List's enumerator throw.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return mvarItems.GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace
