''' <summary>
''' Keeps a list of numeric values, each with an accumulated weight, and offers sorting, extreme and
''' middle lookups on values or weights. By default each value is stored once in a VB Collection
''' keyed by its ToString text, and Add, Subtract, Multiply and Divide change that entry's weight.
''' With single storage set at construction, Add appends unkeyed entries, so duplicates stay
''' separate. Sorts reorder the shared collection in place through Swap, and the GetMid functions
''' sort it first, so any order a caller set earlier is lost. Positions are 1-based throughout,
''' following the Collection.
''' </summary>
Public Class colWeightedList
    ''' <summary>
    ''' Builds a sample list and shows three orderings, the weights of 2 and 7 (both 2), and the
    ''' first middle value; the nine distinct values sort to 1.2, 2, 3.33, 3.4, 4, 6, 6.9, 7, 7.56,
    ''' so the middle is 4.
    ''' </summary>
    Public Shared Sub Test()
        Dim c As colWeightedList = New colWeightedList
        c.Add(2)
        c.Add(2)
        c.Add(6, 3)
        c.Add(6, 2)
        c.Add(7, 2)
        c.Add(3.33, 1)
        c.Add(3.4, 1)
        c.Add(1.2, 1)
        c.Add(6.9, 1)
        c.Add(4)
        c.Add(7.56, 1)
        c.SortWeightHighToLow()
        Dim sOut As String = c.DisplayStructure & vbCrLf
        c.SortValueLowToHigh()
        sOut &= c.DisplayStructure & vbCrLf
        c.SortValueHighToLow()
        sOut &= c.DisplayStructure & vbCrLf
        sOut &= c.GetWeight(2) & vbCrLf
        sOut &= c.GetWeight(7) & vbCrLf
        ' GetMidValues takes no arguments, so the (0) indexes the array it returns.
        Dim d As Double = c.GetMidValues(0)
        sOut &= d & vbCrLf
#If EXCEL = 1 Then
        MsgBox(sOut)
#Else
    MsgBox(sOut, MsgBoxStyle.Critical, "Bored again")
#End If
    End Sub

    ''' <summary>
    ''' Holds one entry; fields are public so the list's methods change weights in place on the
    ''' stored object.
    ''' </summary>
    Public Class clsWeightedValue
        Public value As Double
        Public weight As Double
        Sub New(ByVal v As Double, ByVal w As Double)
            value = v
            weight = w
        End Sub
    End Class
    Private c As New Collection
    ''' <summary>
    ''' When True, entries are added without keys, so GetWeight, Remove and the arithmetic methods'
    ''' key lookups do not find them.
    ''' </summary>
    Private m_SingleStorage As Boolean
    ''' <summary>
    ''' With keys, adding 6 with weight 3 and then 6 with weight 2 leaves one entry for 6 with
    ''' weight 5.
    ''' </summary>
    Public Sub Add(ByVal value As Double, Optional ByVal weight As Double = 1)
        'if the value exists then increment the weight
        'if the value n/a add value
        If m_SingleStorage = True Then
            c.Add(New clsWeightedValue(value, weight))
        Else
            If c.Contains(value.ToString) Then
                'increment the weight
                c(value.ToString).weight += weight
            Else
                c.Add(New clsWeightedValue(value, weight), value.ToString)
            End If
        End If

    End Sub
    Public Sub Clear()
        c.Clear()
    End Sub
    ''' <summary>
    ''' A missing value is added with weight 1 / weight, so Divide(5, 4) on an empty list stores 5
    ''' with weight 0.25; with Double math a zero divisor gives infinity, not an error.
    ''' </summary>
    Public Sub Divide(ByVal value As Double, Optional ByVal weight As Double = 1)
        If c.Contains(value.ToString) Then
            c(value.ToString).weight = c(value.ToString).weight / weight
        Else
            c.Add(New clsWeightedValue(value, 1 / weight), value.ToString)
        End If
    End Sub
    ''' <summary>
    ''' A missing value is added with the multiplier itself as its weight, as if it started at 1.
    ''' </summary>
    Public Sub Multiply(ByVal value As Double, Optional ByVal weight As Double = 1)
        If c.Contains(value.ToString) Then
            c(value.ToString).weight *= weight
        Else
            c.Add(New clsWeightedValue(value, weight), value.ToString)
        End If
    End Sub
    ''' <summary>
    ''' A missing value starts at the negated amount, as if it started at 0.
    ''' </summary>
    Public Sub Subtract(ByVal value As Double, Optional ByVal weight As Double = 1)
        If c.Contains(value.ToString) Then
            c(value.ToString).weight -= weight
        Else
            c.Add(New clsWeightedValue(value, -weight), value.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when the value has no keyed entry.
    ''' </summary>
    Public Sub Remove(ByVal value As Double)
        If c.Contains(value.ToString) Then c.Remove(value.ToString)
    End Sub

    ''' <summary>
    ''' Exchanges the entries at two 1-based positions; the indexes are reordered first so index1 is
    ''' the larger, which the remove-then-insert steps below depend on. The sorts only call it with
    ''' adjacent positions.
    ''' </summary>
    Private Sub Swap(ByVal index1 As Integer, ByVal index2 As Integer)
        Dim t As Integer
        If index1 = index2 Then Exit Sub
        If index2 > index1 Then
            t = index1
            index1 = index2
            index2 = t
            t = Nothing
        End If
        Dim s As clsWeightedValue
        s = c(index1)
        c.Remove(index1)
        ' Remove drops the key, so it is re-added here, or left off in single storage mode. The
        ' larger index is removed first, so index2 still points at the same slot. The second entry
        ' goes in after index1 - 1, which also holds when index1 was the last slot.
        c.Add(s, IIf(m_SingleStorage, Nothing, s.value.ToString), index2)
        ' After the first insert, the entry that was at index2 has moved down to index2 + 1.
        s = c(index2 + 1)
        c.Remove(index2 + 1)
        c.Add(s, IIf(m_SingleStorage, Nothing, s.value.ToString), , index1 - 1)
        s = Nothing
    End Sub
    ''' <summary>
    ''' Bubble sort that walks adjacent pairs from the end toward the front and repeats full passes
    ''' until a pass makes no swap; equal values are not swapped, so their relative order stays.
    ''' </summary>
    Public Sub SortValueHighToLow()
        If c.Count > 1 Then
            Dim i As Integer, j As Boolean
            Do
                j = False
                For i = c.Count - 1 To 1 Step -1
                    If c(i).value < c(i + 1).value Then
                        Swap(i, i + 1)
                        j = True
                    End If
                Next i
            Loop While j = True
        End If
    End Sub
    ''' <summary>
    ''' Same pass structure as SortValueHighToLow with the comparison reversed.
    ''' </summary>
    Public Sub SortValueLowToHigh()
        If c.Count > 1 Then
            Dim i As Integer, j As Boolean
            Do
                j = False
                For i = c.Count - 1 To 1 Step -1
                    If c(i).value > c(i + 1).value Then
                        Swap(i, i + 1)
                        j = True
                    End If
                Next i
            Loop While j = True
        End If
    End Sub
    ''' <summary>
    ''' Orders entries by weight, largest first, using the same repeated passes; for the Test data
    ''' the entry for 6 (weight 5) comes first.
    ''' </summary>
    Public Sub SortWeightHighToLow()
        If c.Count > 1 Then
            Dim i As Integer, j As Boolean
            Do
                j = False
                For i = c.Count - 1 To 1 Step -1
                    If c(i).weight < c(i + 1).weight Then
                        Swap(i, i + 1)
                        j = True
                    End If
                Next i
            Loop While j = True
        End If
    End Sub
    ''' <summary>
    ''' Orders entries by weight, smallest first; GetMidWeightedValues and
    ''' GetMidUniqueWeightedValues rely on it.
    ''' </summary>
    Public Sub SortWeightLowToHigh()
        If c.Count > 1 Then
            Dim i As Integer, j As Boolean
            Do
                j = False
                For i = c.Count - 1 To 1 Step -1
                    If c(i).weight > c(i + 1).weight Then
                        Swap(i, i + 1)
                        j = True
                    End If
                Next i
            Loop While j = True
        End If
    End Sub
    ''' <summary>
    ''' Returns every stored value equal to the largest value, in collection order, or Nothing for
    ''' an empty list; the starting check value of 0 is never compared because the first item always
    ''' takes the first branch.
    ''' </summary>
    Public Function GetHighValues() As Double()
        GetHighValues = Nothing
        Dim iLastIndex As Integer = -1
        If c.Count > 0 Then
            Dim s As clsWeightedValue
            Dim dCheckValue As Double = 0
            For Each s In c
                ' An iLastIndex of -1 means nothing has been found yet, so the first item is taken.
                ' With keyed storage, values are unique and the array has one element.
                If s.value > dCheckValue Or iLastIndex = -1 Then
                    dCheckValue = s.value
                    iLastIndex = 0
                    ReDim GetHighValues(0)
                    GetHighValues.SetValue(dCheckValue, 0)
                ElseIf s.value = dCheckValue Then
                    dCheckValue = s.value
                    iLastIndex += 1
                    ReDim Preserve GetHighValues(iLastIndex)
                    GetHighValues.SetValue(dCheckValue, iLastIndex)
                End If
            Next
            dCheckValue = Nothing
        End If
    End Function
    ''' <summary>
    ''' Mirrors GetHighValues for the smallest value, so negative values are handled even though the
    ''' check value starts at 0.
    ''' </summary>
    Public Function GetLowValues() As Double()
        GetLowValues = Nothing
        Dim iLastIndex As Integer = -1
        If c.Count > 0 Then
            Dim s As clsWeightedValue
            Dim dCheckValue As Double = 0
            For Each s In c
                ' As in GetHighValues, an iLastIndex of -1 marks nothing found yet.
                If s.value < dCheckValue Or iLastIndex = -1 Then
                    dCheckValue = s.value
                    iLastIndex = 0
                    ReDim GetLowValues(0)
                    GetLowValues.SetValue(dCheckValue, 0)
                ElseIf s.value = dCheckValue Then
                    dCheckValue = s.value
                    iLastIndex += 1
                    ReDim Preserve GetLowValues(iLastIndex)
                    GetLowValues.SetValue(dCheckValue, iLastIndex)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Sorts by value, then returns the median. With an odd count, such as 9, d is 4.5 and (4.5 +
    ''' 0.5) \ 1 gives position 5; with an even count, such as 4, positions 2 and 3 are returned, or
    ''' just one when both hold the same value.
    ''' </summary>
    Public Function GetMidValues() As Double()
        GetMidValues = Nothing
        Dim iLastIndex As Integer = -1
        Dim d As Double = 0
        SortValueLowToHigh()
        If c.Count > 0 Then
            d = c.Count / 2
            ' Integer division equals the real half only when the count is even.
            If c.Count \ 2 = d Then
                If c(d).value = c(d + 1).value Then
                    ReDim GetMidValues(0)
                    GetMidValues.SetValue(c(d).value, 0)
                Else
                    ReDim GetMidValues(1)
                    GetMidValues.SetValue(c(d).value, 0)
                    GetMidValues.SetValue(c(d + 1).value, 1)
                End If
            Else
                ReDim GetMidValues(0)
                GetMidValues.SetValue(c((d + 0.5) \ 1).value, 0)
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns every value whose weight equals the largest weight, in collection order; for the
    ''' Test data that is just 6, with weight 5.
    ''' </summary>
    Public Function GetHighWeightedValues() As Double()
        GetHighWeightedValues = Nothing
        Dim iLastIndex As Integer = -1
        If c.Count > 0 Then
            ' s is a scratch copy, so stored entries are never changed. An iLastIndex of -1 means
            ' s is not yet set.
            Dim s As clsWeightedValue = New clsWeightedValue(0, 0)
            For Each cItem As clsWeightedValue In c
                If cItem.weight > s.weight Or iLastIndex = -1 Then
                    s.value = cItem.value
                    s.weight = cItem.weight
                    iLastIndex = 0
                    ReDim GetHighWeightedValues(iLastIndex)
                    GetHighWeightedValues.SetValue(s.value, 0)
                ElseIf cItem.weight = s.weight Then
                    s.value = cItem.value
                    s.weight = cItem.weight
                    iLastIndex += 1
                    ReDim Preserve GetHighWeightedValues(iLastIndex)
                    GetHighWeightedValues.SetValue(s.value, iLastIndex)
                End If
            Next
            s = Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the values sharing the smallest weight in collection order; for the Test data that
    ''' is every value added with weight 1.
    ''' </summary>
    Public Function GetLowWeightedValues() As Double()
        GetLowWeightedValues = Nothing
        Dim iLastIndex As Integer = -1
        If c.Count > 0 Then
            Dim s As clsWeightedValue = New clsWeightedValue(0, 0)
            For Each cItem As clsWeightedValue In c
                If cItem.weight < s.weight Or iLastIndex = -1 Then
                    s.value = cItem.value
                    s.weight = cItem.weight
                    iLastIndex = 0
                    ReDim GetLowWeightedValues(iLastIndex)
                    GetLowWeightedValues.SetValue(s.value, 0)
                ElseIf cItem.weight = s.weight Then
                    s.value = cItem.value
                    s.weight = cItem.weight
                    iLastIndex += 1
                    ReDim Preserve GetLowWeightedValues(iLastIndex)
                    GetLowWeightedValues.SetValue(s.value, iLastIndex)
                End If
            Next
            s = Nothing
        End If
    End Function
    ''' <summary>
    ''' Sorts by weight, then picks the middle position or positions, as GetMidValues does; the
    ''' equality test compares the two middle entries' values, not their weights.
    ''' </summary>
    Public Function GetMidWeightedValues() As Double()
        GetMidWeightedValues = Nothing
        Dim d As Double = 0
        If c.Count > 0 Then
            SortWeightLowToHigh()
            d = c.Count / 2
            If c.Count \ 2 = d Then
                If c(d).value = c(d + 1).value Then
                    ReDim GetMidWeightedValues(0)
                    GetMidWeightedValues.SetValue(c(d).value, 0)
                Else
                    ReDim GetMidWeightedValues(1)
                    GetMidWeightedValues.SetValue(c(d).value, 0)
                    GetMidWeightedValues.SetValue(c(d + 1).value, 1)
                End If
            Else
                ReDim GetMidWeightedValues(0)
                GetMidWeightedValues.SetValue(c((d + 0.5) \ 1).value, 0)
            End If
        End If
    End Function
    ''' <summary>
    ''' Sorts by weight in the chosen direction, keeps only the first entry seen for each distinct
    ''' weight, then takes the middle of those survivors. In the Test data the weights 1, 2 and 5
    ''' leave three entries, and the middle one is whichever weight-2 entry sorted first.
    ''' </summary>
    Public Function GetMidUniqueWeightedValues( _
            Optional ByVal bHighToLow As Boolean = False) As Double()
        GetMidUniqueWeightedValues = Nothing
        Dim i As Integer = 1
        Dim d As Double = 0
        Dim colUnique As Collection = Nothing
        If c.Count > 0 Then
            colUnique = New Collection
            If bHighToLow Then
                SortWeightHighToLow()
            Else
                SortWeightLowToHigh()
            End If
            Do
                ' Weights are keyed by their ToString text, so two weights that print alike count
                ' as one.
                If Not colUnique.Contains(c(i).weight.ToString) Then
                    colUnique.Add(c(i), c(i).weight.ToString)
                End If
                i += 1
            Loop While i <= c.Count
            d = colUnique.Count / 2
            If colUnique.Count \ 2 = d Then
                ' As in GetMidWeightedValues, the two middle entries are compared by value.
                If colUnique(d).value = colUnique(d + 1).value Then
                    ReDim GetMidUniqueWeightedValues(0)
                    GetMidUniqueWeightedValues.SetValue(colUnique(d).value, 0)
                Else
                    ReDim GetMidUniqueWeightedValues(1)
                    GetMidUniqueWeightedValues.SetValue(colUnique(d).value, 0)
                    GetMidUniqueWeightedValues.SetValue(colUnique(d + 1).value, 1)
                End If
            Else
                ReDim GetMidUniqueWeightedValues(0)
                GetMidUniqueWeightedValues.SetValue(colUnique((d + 0.5) \ 1).value, 0)
            End If
            colUnique.Clear()
            colUnique = Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns 0 for a value with no keyed entry, which cannot be told apart from a stored weight
    ''' of 0.
    ''' </summary>
    Public Function GetWeight(ByVal value As Double) As Double
        If c.Contains(value.ToString) Then Return c(value.ToString).weight Else Return 0
    End Function
    ''' <summary>
    ''' Lists each entry as "value = weight" in the current collection order, one per line, with no
    ''' trailing line break; an empty list gives an empty string.
    ''' </summary>
    Public Function DisplayStructure() As String
        DisplayStructure = ""
        If c.Count > 0 Then
            Dim i As Integer = 1
            Do
                If DisplayStructure.Length > 0 Then DisplayStructure &= vbCrLf
                DisplayStructure &= c(i).value & " = " & c(i).weight
                i += 1
            Loop While i <= c.Count
        End If
    End Function

    ''' <summary>
    ''' Storage mode is fixed here; no other member changes it.
    ''' </summary>
    Public Sub New(Optional ByVal bSingleStorage As Boolean = False)
        m_SingleStorage = bSingleStorage
    End Sub

End Class
