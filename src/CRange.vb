''' <summary>
''' CRange holds an inclusive range of item numbers, where a negative nLast means the range has no
''' upper end. CRangesCollection parses a text spec such as "1-3;5,all" into CRange entries. It
''' reports whether an item is in the collection by checking each entry in turn.
''' </summary>
Class CRange
    Public nFirst As Integer
    Public nLast As Integer
    Public Function IsItemInRange(ByVal nItemNum As Integer) As Boolean
        ' A negative nLast marks an open-ended range, such as the (0, -1) produced by "all". Every
        ' item from nFirst upward matches it.
        If (nLast < 0) Then
            Return nItemNum >= nFirst
        Else
            Return nItemNum >= nFirst And nItemNum <= nLast
        End If
    End Function
End Class

Class CRangesCollection
    Protected m_RangesList As New List(Of CRange)
    Public Function GetItemsQuantity() As Integer
        Return m_RangesList.Count
    End Function
    Public Function GetItem(ByVal i As Integer) As CRange
        ' An index outside 0 to count-1 raises ApplicationException instead of the list's own
        ' out-of-range error.
        If ((i < 0) Or (i >= GetItemsQuantity())) Then
            Throw New ApplicationException
        End If
        Return m_RangesList(i)
    End Function
    Public Sub Clear()
        m_RangesList.Clear()
    End Sub
    Public Sub Add(ByVal nFirst As Integer, ByVal nLast As Integer)
        Dim Range As CRange
        Range = New CRange
        Range.nFirst = nFirst
        Range.nLast = nLast
        m_RangesList.Add(Range)
    End Sub
    Public Function GetSeparatorPosition(ByRef s As String, ByVal ch As Char) As Integer
        Dim nIndex As Integer
        nIndex = s.IndexOf(ch)
        ' Zero serves as the "not found" value here; Add then takes the rest of the string as the
        ' element.
        If nIndex < 0 Then
            Return 0
        End If
        Return nIndex
    End Function
    ''' <summary>
    ''' ";" is first turned into ",". Each element is either "all" in any case, a single number n
    ''' stored as (n, n), or "a-b" stored as (a, b). For example, "2-4;7" becomes "2-4,7", which
    ''' adds (2,4) and then (7,7). A non-numeric part makes Convert.ToInt32 throw, and the exception
    ''' reaches the caller.
    ''' </summary>
    Public Sub Add(ByVal sRange As String)
        Dim nCurPos As Integer
        Dim nSeparatorPos As Integer
        nCurPos = 0
        sRange = sRange.Replace(";", ",")
        While nCurPos < sRange.Length
            Dim sRangeElement As String
            sRangeElement = sRange.Substring(nCurPos)
            nSeparatorPos = GetSeparatorPosition(sRangeElement, ","c)
            If nSeparatorPos = 0 Then
                nSeparatorPos = sRangeElement.Length
            End If
            sRangeElement = sRangeElement.Substring(0, nSeparatorPos)
            sRangeElement = sRangeElement.ToLower
            If sRangeElement = "all" Then
                Add(0, -1)
            Else
                Dim nDashPos As Integer = sRangeElement.IndexOf("-")
                If nDashPos < 0 Then
                    Add(Convert.ToInt32(sRangeElement), Convert.ToInt32(sRangeElement))
                Else
                    Dim sFirst, sLast As String
                    sFirst = sRangeElement.Substring(0, nDashPos)
                    sLast = sRangeElement.Substring(nDashPos + 1, sRangeElement.Length - nDashPos - 1)
                    Add(Convert.ToInt32(sFirst), Convert.ToInt32(sLast))
                End If
            End If
            ' Steps past the comma to the next element. After the last element this overshoots the
            ' length by one, which ends the loop: with "2-4,7" the position goes 0, 4, 6.
            nCurPos = nCurPos + nSeparatorPos + 1
        End While
    End Sub
    Public Function IsItemInCollection(ByVal nItemNum As Integer) As Boolean
        Dim Item As CRange
        ' Returns True as soon as any range holds the item. An empty collection returns False.
        For Each Item In m_RangesList
            If Item.IsItemInRange(nItemNum) Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
