''' <summary>
''' Sorts arrays of Integer, Long, Double or String by repeated selection and returns the original
''' indices in sorted order, not the sorted values. Each pass scans every element not yet placed and
''' takes the smallest (UP) or largest (otherwise). It then records that element's index and marks
''' it in a Boolean array, so a list of n items costs n passes of n comparisons each. Sort_String
''' turns the index order from Get_SortString into a new array of the strings.
''' </summary>
Friend Module CommonSort

    '排序方向枚举 
    Public Enum EnumSortDirection
        ''' <summary>
        ''' The functions test only for UP, so DOWN or any other value sorts in descending order.
        ''' </summary>
        UP = &H1000
        DOWN = &H2000
    End Enum

    '三种数据类型排序全部可用
    Public Function Get_SortInteger(ByVal List() As Integer, ByVal Dir As EnumSortDirection) As Integer()
        '如果不是给定的类型 返回nothing
        If IsNothing(List) Then Return Nothing
        ' R receives one index per element, and UsedIndex marks the elements already placed. For
        ' an empty array UBound is -1, so both arrays are empty, no pass runs and an empty result
        ' comes back.
        Dim R(UBound(List)) As Integer
        Dim UsedIndex(UBound(List)) As Boolean
        Dim N As Integer
        Dim i, j As Integer
        Dim Last, MinOrMax As Long
        Dim Index As Integer
        If Dir = EnumSortDirection.UP Then
            Last = Int32.MinValue
            N = 0
            For i = 0 To UBound(List)
                ' As a Long, this is one more than any Integer, so the first unused element always
                ' beats it and Index is set in every pass. The strict < keeps the earliest of
                ' equal values, so {5,2,5,1} gives {3,1,0,2}.
                MinOrMax = CLng(Int32.MaxValue) + 1
                For j = 0 To UBound(List)
                    If Not UsedIndex(j) And List(j) < MinOrMax Then
                        Index = j
                        MinOrMax = List(j)
                    End If
                Next
                R(N) = Index
                UsedIndex(Index) = True
                Last = MinOrMax
                N += 1
            Next
        Else
            MinOrMax = CLng(Int32.MaxValue) + 1
            N = 0
            For i = 0 To UBound(List)
                ' One below Int32.MinValue, so every Integer is above it and each descending pass
                ' picks an index.
                Last = CLng(Int32.MinValue) - 1
                For j = 0 To UBound(List)
                    ' The strict < keeps equal maxima in their original order, so {5,2,5,1} sorted
                    ' descending gives {0,2,1,3}.
                    If Not UsedIndex(j) And Last < List(j) Then
                        Index = j
                        Last = List(j)
                    End If
                Next
                R(N) = Index
                UsedIndex(Index) = True
                MinOrMax = Last
                N += 1
            Next
        End If
        Get_SortInteger = R
    End Function

    ''' <summary>
    ''' Uses the same selection scheme as Get_SortInteger for Long values and returns Nothing for a
    ''' Nothing array.
    ''' </summary>
    Public Function Get_SortLong(ByVal List() As Long, ByVal Dir As EnumSortDirection) As Integer()
        Dim R() As Integer = Nothing
        Dim N As Integer
        Dim i, j As Integer
        Dim Last, MinOrMax As Long
        Dim Index As Integer
        If IsNothing(List) Then Return Nothing
        ReDim R(UBound(List))
        Dim UsedIndex(UBound(List)) As Boolean
        If Dir = EnumSortDirection.UP Then
            Last = Int64.MinValue + 1
            N = 0
            For i = 0 To UBound(List)
                ' No Long lies beyond every other, so each pass starts from its first unused element.
                Index = Array.IndexOf(UsedIndex, False)
                ' The start is the earliest unused index and the test is strict, so equal values
                ' stay in their original order.
                MinOrMax = List(Index)
                For j = 0 To UBound(List)
                    If Not UsedIndex(j) And List(j) < MinOrMax Then
                        Index = j
                        MinOrMax = List(j)
                    End If
                Next
                R(N) = Index
                UsedIndex(Index) = True
                Last = MinOrMax
                N += 1
            Next
        Else
            MinOrMax = Int64.MaxValue
            N = 0
            For i = 0 To UBound(List)
                ' The descending pass starts the same way, and its strict < also keeps the
                ' earliest of equal maxima.
                Index = Array.IndexOf(UsedIndex, False)
                Last = List(Index)
                For j = 0 To UBound(List)
                    If Not UsedIndex(j) And Last < List(j) Then
                        Index = j
                        Last = List(j)
                    End If
                Next
                R(N) = Index
                UsedIndex(Index) = True
                MinOrMax = Last
                N += 1
            Next
        End If
        Get_SortLong = R
    End Function

    ''' <summary>
    ''' Uses the same selection scheme for Double values and returns indices in ascending or
    ''' descending value order.
    ''' </summary>
    Public Function Get_SortDouble(ByVal List() As Double, ByVal Dir As EnumSortDirection) As Integer()
        Dim R(UBound(List)) As Integer
        Dim UsedIndex(UBound(List)) As Boolean
        Dim N As Integer
        Dim i, j As Integer
        Dim Last, MinOrMax As Double
        Dim Index As Integer
        If Dir = EnumSortDirection.UP Then
            Last = -72057594037927936.0
            N = 0
            For i = 0 To UBound(List)
                ' Each pass starts from its first unused element, so no value is out of reach.
                Index = Array.IndexOf(UsedIndex, False)
                ' If this starting value is NaN, every comparison against it is false, so that NaN
                ' is taken in this pass.
                MinOrMax = List(Index)
                For j = 0 To UBound(List)
                    If Not UsedIndex(j) And List(j) < MinOrMax Then
                        Index = j
                        MinOrMax = List(j)
                    End If
                Next
                R(N) = Index
                UsedIndex(Index) = True
                Last = MinOrMax
                N += 1
            Next
        Else
            MinOrMax = 72057594037927936.0
            N = 0
            For i = 0 To UBound(List)
                Index = Array.IndexOf(UsedIndex, False)
                Last = List(Index)
                For j = 0 To UBound(List)
                    If Not UsedIndex(j) And Last < List(j) Then
                        Index = j
                        Last = List(j)
                    End If
                Next
                R(N) = Index
                UsedIndex(Index) = True
                MinOrMax = Last
                N += 1
            Next
        End If
        Get_SortDouble = R
    End Function

    ''' <summary>
    ''' Returns the index order of the strings, compared with Visual Basic string operators, which
    ''' follow the Option Compare setting.
    ''' </summary>
    Public Function Get_SortString(ByVal List() As String, ByVal Dir As EnumSortDirection) As Integer()
        Dim R() As Integer = Nothing
        '如果不是给定的类型 返回nothing
        If IsNothing(List) Then Return R
        ReDim R(UBound(List))
        Dim UsedIndex(UBound(List)) As Boolean
        Dim N As Integer
        Dim i, j As Integer
        Dim Last, MinOrMax As String
        Dim Index As Integer
        If Dir = EnumSortDirection.UP Then
            N = 0
            For i = 0 To UBound(List)
                ' The first unused element is the seed, so the <= test matches it and Index is set
                ' on every pass. Because <= lets a later equal string win, ties come out latest
                ' index first: {"b","a","b"} gives {1,2,0}.
                MinOrMax = List(Array.IndexOf(UsedIndex, False))
                For j = 0 To UBound(List)
                    If Not UsedIndex(j) And List(j) <= MinOrMax Then
                        Index = j
                        MinOrMax = List(j)
                    End If
                Next
                R(N) = Index
                UsedIndex(Index) = True
                N += 1
            Next
        Else
            N = 0
            For i = 0 To UBound(List)
                Last = ""
                For j = 0 To UBound(List)
                    ' Last is reset on each pass, and the <= test lets a later equal string
                    ' replace the current pick, so the descending order also places ties latest
                    ' index first.
                    If Not UsedIndex(j) And Last <= List(j) Then
                        Index = j
                        Last = List(j)
                    End If
                Next
                R(N) = Index
                UsedIndex(Index) = True
                N += 1
            Next
        End If
        Return R
    End Function

    ''' <summary>
    ''' Builds a new array holding List's strings in sorted order from the index order of
    ''' Get_SortString, and returns Nothing for a Nothing array.
    ''' </summary>
    Public Function Sort_String(ByVal List() As String, ByVal Dir As EnumSortDirection) As String()
        Dim Index() As Integer
        Dim Rst() As String = Nothing
        Dim i As Integer
        If IsNothing(List) Then Return Rst
        Index = Get_SortString(List, Dir)
        ReDim Rst(UBound(Index))
        For i = 0 To UBound(Index)
            ' Index(i) is the position in List of the i-th string in sorted order, and only Rst is
            ' written, so List keeps its order.
            Rst(i) = List(Index(i))
        Next
        Return Rst
    End Function

End Module
