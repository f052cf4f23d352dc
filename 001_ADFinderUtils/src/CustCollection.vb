' Keeps an ordered list of CustomItem name/value pairs that can be found by key or by position,
' with keys matched ignoring case. Add wraps the pair in a CustomItem and hands it to AddItem,
' which either appends it or replaces the item already holding that key, so each key appears at
' most once. Key-based members call CheckKey, which rejects blank keys, and then CheckKeyIfExists,
' a linear scan that returns the position or -1.
Imports System.DirectoryServices

Public Class CustCollection

    Inherits CollectionBase

    Public Overridable Sub Add(ByVal key As String, ByVal value As Object)
        Dim c As New CustomItem
        CheckKey(key)
        c.Name = key
        c.Value = value
        AddItem(c)
    End Sub

    Public Sub Remove(ByVal key As String)
        CheckKey(key)
        RemoveItem(key)
    End Sub

    Public Sub Remove(ByVal index As Integer)
        InnerList.RemoveAt(index)
    End Sub

    Protected Sub RemoveItem(ByVal key As String)
        CheckKey(key)
        Dim iExists As Integer = CheckKeyIfExists(key)
        If iExists <> -1 Then
            InnerList.RemoveAt(iExists)
        End If
    End Sub


    Public Function CheckIfExists(ByVal key As String) As Boolean
        CheckKey(key)
        If CheckKeyIfExists(key) = -1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Default Public ReadOnly Property Item(ByVal key As String) As CustomItem
        Get
            CheckKey(key)
            ' For a key not in the list the scan returns -1 and the indexer throws, so callers
            ' test CheckIfExists first.
            Return CType(InnerList(CheckKeyIfExists(key)), CustomItem)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As CustomItem
        Get
            Return CType(InnerList(index), CustomItem)
        End Get
    End Property

    Protected Function CheckKeyIfExists(ByVal key As String) As Integer
        Dim i As Integer
        For i = 0 To InnerList.Count - 1
            If String.Compare(CType(InnerList(i), CustomItem).Name, key, True) = 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

    Protected Sub AddItem(ByVal obj As CustomItem)
        Dim iExists As Integer
        iExists = CheckKeyIfExists(obj.Name)
        If iExists = -1 Then
            obj.Index = InnerList.Count
            InnerList.Add(obj)
        Else
            obj.Index = iExists
            ' Replacing in place keeps the old position: adding "mail" when "Mail" sits at
            ' position 2 leaves one item at 2 holding the new value.
            InnerList(iExists) = obj
        End If
    End Sub
    Private Sub CheckKey(ByVal key As String)
        ' The key is trimmed before the comparison, so keys made only of spaces are rejected too.
        If key.Trim = String.Empty Then
            Throw New ApplicationException("Key can't be empty string")
        End If
    End Sub
End Class
