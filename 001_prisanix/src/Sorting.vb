Imports System
Imports System.Math
Imports Microsoft.VisualBasic
''' <summary>
''' In-place sorting, index and combination helpers over 0-based arrays.
''' </summary>
Public Module Sorting

    'SORTING ROUTINES

    '****************************************************************************************************
    'FUNCTION: ParallelBubbleSort
    'ARGUMENTS: (byRef Array, byRef ArrayToSortBy) 2 byRef arrays to be simulatneously sorted. Each array must be the same length. 
    '           If an element in ArrayToSortBy is permuted, then the elements of Array are permuted in the same way
    '****************************************************************************************************
    Public Sub ParallelBubbleSort(ByRef Array As Integer(), ByRef ArrayToSortBy As Integer())

        'set the upperbounds of each of the sequential arrays
        'if they do not all have the same number of elements throw an error
        Dim i, j As Integer
        Dim nuA As Integer = Array.GetUpperBound(0)
        Dim nuB As Integer = ArrayToSortBy.GetUpperBound(0)
        ' A length mismatch raises error 9999 before any element moves.
        If nuA <> nuB Then
            Err.Raise(9999)
        End If

        ' This is an exchange sort: after pass i, slot i holds the smallest remaining key, using
        ' n(n-1)/2 comparisons. Equal keys can change order; keys (2,2,1) end as (1,2,2) with the
        ' first 2 moved last.
        For i = 0 To nuB
            For j = (i + 1) To nuB
                'if the first array is larger than the second then swap elements in both arrays
                If ArrayToSortBy(i) > ArrayToSortBy(j) Then
                    SwapIntegers(Array(i), Array(j))
                    SwapIntegers(ArrayToSortBy(i), ArrayToSortBy(j))
                End If
            Next j
        Next i
    End Sub

    '****************************************************************************************************
    'FUNCTION: ParallelBubbleSort (ascending and descending order)
    'ARGUMENTS: (byRef Array, byRef ArrayToSortBy) 2 byRef arrays to be simulatneously sorted. Each array must be the same length. 
    '           If an element in ArrayToSortBy is permuted, then the elements of Array are permuted in the same way
    '           (strDirection) "ASCENDING" or "DESCENDING"
    '****************************************************************************************************
    Public Sub ParallelBubbleSort(ByRef Array As Integer(), ByRef ArrayToSortBy As Double(), _
    Optional ByVal strDirection As String = "ASCENDING")

        'set the upperbounds of each of the sequential arrays
        'if they do not all have the same number of elements throw an error
        Dim i, j As Integer
        Dim nuA As Integer = Array.GetUpperBound(0)
        Dim nuB As Integer = ArrayToSortBy.GetUpperBound(0)
        If nuA <> nuB Then
            Err.Raise(9999)
        End If

        For i = 0 To nuB
            For j = (i + 1) To nuB
                'if the first array is larger than the second then swap elements in both arrays
                If strDirection = "ASCENDING" Then
                    If ArrayToSortBy(i) > ArrayToSortBy(j) Then
                        SwapIntegers(Array(i), Array(j))
                        SwapDoubles(ArrayToSortBy(i), ArrayToSortBy(j))
                    End If
                End If

                If strDirection = "DESCENDING" Then
                    If ArrayToSortBy(i) < ArrayToSortBy(j) Then
                        SwapIntegers(Array(i), Array(j))
                        SwapDoubles(ArrayToSortBy(i), ArrayToSortBy(j))
                    End If
                End If
            Next j
        Next i

    End Sub

    '****************************************************************************************************
    'FUNCTION: ParallelBubbleSort
    'ARGUMENTS: (byRef Array, byRef ArrayToSortBy) 2 byRef arrays to be simulatneously sorted. Each array must be the same length. 
    '           If an element in ArrayToSortBy is permuted, then the elements of Array are permuted in the same way
    '****************************************************************************************************
    Public Sub ParallelBubbleSort(ByRef Array As String(), ByRef ArrayToSortBy As String())

        'set the upperbounds of each of the sequential arrays
        'if they do not all have the same number of elements throw an error
        Dim i, j As Integer
        Dim nuA As Integer = Array.GetUpperBound(0)
        Dim nuB As Integer = ArrayToSortBy.GetUpperBound(0)
        If nuA <> nuB Then
            Err.Raise(9999)
        End If

        For i = 0 To nuB
            For j = (i + 1) To nuB
                'if the first array is larger than the second then swap elements in both arrays
                If ArrayToSortBy(i) > ArrayToSortBy(j) Then
                    SwapStrings(Array(i), Array(j))
                    SwapStrings(ArrayToSortBy(i), ArrayToSortBy(j))
                End If
            Next j
        Next i
    End Sub

    '****************************************************************************************************
    'FUNCTION: SwapDoubles
    'ARGUMENTS: n1, n2 doubles
    '****************************************************************************************************
    Public Sub SwapDoubles(ByRef n1 As Double, ByRef n2 As Double)
        'SwapDoubles(n1,n2) takes two Dobule variables and swaps them
        'Souce: http://www.freevbcode.com/ShowCode.Asp?ID=101

        Dim bTemp As Double
        bTemp = n1
        n1 = n2
        n2 = bTemp

    End Sub

    '****************************************************************************************************
    'FUNCTION: SwapStrings
    'ARGUMENTS: str1, str2 strings
    '****************************************************************************************************
    Public Sub SwapStrings(ByRef str1 As String, ByRef str2 As String)
        'SwapStrings(str1,str2) takes two String variables and swaps them
        'Souce: http://www.freevbcode.com/ShowCode.Asp?ID=101

        Dim strTemp As String
        strTemp = str1
        str1 = str2
        str2 = strTemp

    End Sub

    '******************************************************************************************************
    Public Function HeapSortIndex(ByVal Keys As Double(), ByVal blnDescending As Boolean) As Integer()
        'RETURNS: n 1-dimensional INTEGER ARRAY providing the index of the input array sorted based on the heap index algorithm

        'similar to quick sore, but sorts only 
        'implementing based on Wikipedia entry


        Dim i As Integer
        ' Keys are never reordered; the result lists positions in Keys. For n = 0 the index array
        ' is empty and is returned as is.
        Dim n As Integer = Keys.Length
        Dim Index(n - 1) As Integer
        For i = 0 To n - 1
            Index(i) = i
        Next i

        'build the heap in array Index so that largest value is at the root
        For i = n \ 2 - 1 To 0 Step -1
            ' The heap is built from the last parent down to the root. Example n = 6: i = 2, 1, 0.
            Heapify(Keys, Index, i, CLng(n), blnDescending)
        Next i

        'exchange the root element (largest value) with the last element
        Dim j As Integer
        For j = n - 1 To 1 Step -1
            ' The root is the largest key when ascending and the smallest when descending. Moving
            ' it to slot j and shrinking the heap to j elements fills the result from the end.
            SwapIntegers(Index(0), Index(j))
            'Put the heap back in array order, testing against the max size of the new heap
            Heapify(Keys, Index, 0, CLng(j), blnDescending)
        Next j

        'Revert the output to put the index back in the original search order
        If blnDescending Then

            'Initialize the value of Index of proper length
            Dim RevertIndex(n - 1) As Integer
            For i = 0 To n - 1
                RevertIndex(i) = (n - 1) - Index(i)
            Next i
        End If

        'if ascending, just return index
        Return Index

    End Function

    '******************************************************************************************************
    Public Function HeapSortIndex(ByVal Keys As Integer(), ByVal blnDescending As Boolean) As Integer()
        'RETURNS: n 1-dimensional INTEGER ARRAY providing the index of the input array sorted based on the heap index algorithm



        'similar to quick sore, but sorts only 
        'implementing based on Wikipedia entry

        Dim i As Integer
        Dim n As Integer = Keys.Length
        Dim Index(n - 1) As Integer
        For i = 0 To n - 1
            Index(i) = i
        Next i

        'build the heap in array Index so that largest value is at the root
        For i = n \ 2 - 1 To 0 Step -1
            ' Same steps as the Double overload.
            Heapify(Keys, Index, i, CLng(n), blnDescending)
        Next i

        'exchange the root element (largest value) with the last element
        Dim j As Integer
        For j = n - 1 To 1 Step -1
            SwapIntegers(Index(0), Index(j))
            'Put the heap back in array order, testing against the max size of the new heap
            Heapify(Keys, Index, 0, CLng(j), blnDescending)
        Next j

        'Revert the output to put the index back in the original search order
        If blnDescending Then

            'Initialize the value of Index of proper length
            Dim RevertIndex(n - 1) As Integer
            For i = 0 To n - 1
                RevertIndex(i) = (n - 1) - Index(i)
            Next i
        End If

        'if ascending, just return index
        Return Index

    End Function

    '******************************************************************************************************
    Private Sub Heapify(ByVal Keys As Double(), ByVal Index As Integer(), ByVal i As Integer, ByVal n As Long, ByVal blnDescending As Boolean)
        'RETURNS: none. subroutine converts Index to the indecies of the newly sorted order

        Dim j As Integer
        ' Only nodes with at least one child, i < n \ 2, are sifted; the children of i sit at 2i+1
        ' and 2i+2.
        Do While i < n \ 2

            'the left child is itself with two child nodes
            j = 2 * i + 1

            'if the left childs index is less that the total number of these, 
            'then init a new variable and set to the left childs index
            If j + 1 < n Then

                'if we are sorting in ascending order
                If blnDescending = False Then
                    'if the child to the left is less than the child to the right of this child
                    'then set the index to the right childs index
                    If Keys(Index(j)) < Keys(Index(j + 1)) Then
                        ' Ascending builds a max-heap by following the larger child; descending
                        ' builds a min-heap by following the smaller one.
                        j = j + 1
                    End If
                End If

                'if we are sorting into descending order
                'it is possible to combine these two, but this would be less descriptive for noobs
                If blnDescending = True Then
                    'if the child to the left is greater than the child to the right
                    If Keys(Index(j)) > Keys(Index(j + 1)) Then
                        j = j + 1
                    End If
                End If


            End If

            'if the index of the key in the heap is greater than the index of this key in the
            'child, then exit the loop, we are done, because by placing the greatest number
            'as the root node then we reduce the need to search over for another greater number
            If Not blnDescending Then
                'if we are sorting in ascending order
                If Keys(Index(i)) >= Keys(Index(j)) Then
                    ' Equal keys stop the sift, so ties are not moved.
                    Exit Do
                End If
            Else
                If Keys(Index(i)) <= Keys(Index(j)) Then
                    Exit Do
                End If
            End If
            ' Only Index entries move and Keys stay untouched. Index is an array reference, so
            ' these swaps change the caller's array.
            SwapIntegers(Index(i), Index(j))
            i = j

        Loop
    End Sub

    '******************************************************************************************************
    Private Sub Heapify(ByVal Keys As Integer(), ByVal Index As Integer(), ByVal i As Integer, ByVal n As Long, ByVal blnDescending As Boolean)
        'RETURNS: none. subroutine converts Index to the indecies of the newly sorted order


        Dim j As Integer
        ' Same sift as the Double overload, applied to Integer keys.
        Do While i < n \ 2

            'the left child is itself with two child nodes
            j = 2 * i + 1

            'if the left childs index is less that the total number of these, 
            'then init a new variable and set to the left childs index
            If j + 1 < n Then

                'if we are sorting in ascending order
                If blnDescending = False Then
                    'if the child to the left is less than the child to the right of this child
                    'then set the index to the right childs index
                    If Keys(Index(j)) < Keys(Index(j + 1)) Then
                        j = j + 1
                    End If
                End If

                'if we are sorting into descending order
                'it is possible to combine these two, but this would be less descriptive for noobs
                If blnDescending = True Then
                    'if the child to the left is greater than the child to the right
                    If Keys(Index(j)) > Keys(Index(j + 1)) Then
                        j = j + 1
                    End If
                End If


            End If

            'if the index of the key in the heap is greater than the index of this key in the
            'child, then exit the loop, we are done, because by placing the greatest number
            'as the root node then we reduce the need to search over for another greater number
            If Not blnDescending Then
                'if we are sorting in ascending order
                If Keys(Index(i)) >= Keys(Index(j)) Then
                    Exit Do
                End If
            Else
                If Keys(Index(i)) <= Keys(Index(j)) Then
                    Exit Do
                End If
            End If
            SwapIntegers(Index(i), Index(j))
            i = j

        Loop
    End Sub

    '******************************************************************************************************
    Public Sub SwapIntegers(ByRef n1 As Integer, ByRef n2 As Integer)
        'RETURNS: none. swaps the variables in n1, n2

        'SwapIntegers(n1,n2) takes two Integer variables and swaps them
        'Souce: http://www.freevbcode.com/ShowCode.Asp?ID=101

        Dim bTemp As Integer
        bTemp = n1
        n1 = n2
        n2 = bTemp

    End Sub

    '******************************************************************************************************
    Public Function Max3(ByVal x1 As Double, ByVal x2 As Double, ByVal x3 As Double) As Double
        'RETURNS: (Double) the value of the largest of three inputs, if two or more of the inputs are the same
        '         then return -1

        If x1 = x2 Then Return -1
        ' Any tie returns -1, even when the tied values are not the largest: (5,1,1) gives -1.
        If x1 = x3 Then Return -1
        If x2 = x3 Then Return -1

        If (x1 > x2) Then
            If (x1 > x3) Then Return (x1)
            Return (x3)
        Else
            If (x2 > x3) Then Return (x2)
            Return (x3)
        End If

    End Function

    '***********************************************************************************************************
    Public Sub NextCombination(ByRef C As Integer(), ByVal N As Integer, ByVal k As Integer)
        'RETURNS: none. The sub routine takes the current combination of k numbers in ccombination c from N available numbers
        '         (from 0 to N-1) and generates the next combination of the array in c. If c=-1 at i=0, then there is no
        '         next combination

        'intialize and destroy the next combination of k numbers from N available numbers
        Dim i, j As Integer

        'there is no system of n to nCk if k= 0, if this is the case, then just exit the subroutine
        If (k = 0) Then Exit Sub

        'if the initial case is encoutered and the array C indicates that it is -1, then fill it with the indecies of the
        'first possible arrangement
        If (C(0) = -1) Then
            ' C(0) = -1 means no combination yet, so the first one, 0..k-1, is written. C must
            ' hold at least k elements.
            For i = 0 To k - 1
                C(i) = i
            Next i
            Exit Sub
        End If

        'the code below only applies to the case that c(0) >= 0
        'special case if k = 1, this does not remove any information so it is generally handled by the code below
        'however this cae reduces computation
        If (k = 1) Then
            ' Values run from 0 to N - 1; after N - 1 the single element becomes -1 to signal the
            ' end.
            If (C(0) < (N - 1)) Then
                C(0) += 1
                Exit Sub
            ElseIf (C(0) = N - 1) Then
                C(0) = -1
                Exit Sub
            End If
        End If

        'if c(0) >= 0 and k > 1, then we need to look for the rightmost k-1 elements
        'of Cfor which C(j) < N - k + j
        For j = k - 1 To -1 Step -1
            'if we reach -1 before identifying a C(j) then c is fixed at -1.
            'as these values are not incremented it just means that -1 is coded into all c(j)
            If (j = -1) Then
                ' The j = -1 test must come before the C(j) test to avoid reading C(-1). Reaching
                ' it means the current combination was the last one.
                FillArray(C, -1)
                Exit Sub
            End If
            ' Position j can hold at most N - k + j, which leaves room for the tail after it.
            ' Example N = 5, k = 3: the limits are (2,3,4).
            If (C(j) < (N - k + j)) Then Exit For
        Next j

        'Increment C(j) and set the higher elements of c to consecutive higher values
        'C(j) <- C(j) + 1
        'C(j+m) = C(j) + m
        'if there is a value of J identified that is not -1, then we have just identified the index J of C that can be incremented
        'and whose tail can be reset based on the next value of C(j)
        'C(0,1,2,..., j-1) = C(0,1,2, ..., j - 1) remains the same
        C(j) += 1

        ' Example N = 5, k = 3, C = (0,3,4): positions 2 and 1 sit at their limits, C(0) becomes 1
        ' and the tail becomes (2,3), giving (1,2,3).
        For i = j + 1 To k - 1
            C(i) = C(i - 1) + 1
        Next i

    End Sub

    '******************************************************************************************************
    Public Sub NextCombination_List(ByRef CList As Integer(), ByVal k As Integer)
        'RETURNS: none. replaces the current computation contained within CList with the next combination

        'redefines the clist in terms of the C deifinition of the array based on locations
        'uses the next combination function to generate the resultant correction

        Dim c As Integer()
        Dim i, j, N As Integer
        N = CList.Length
        ReDim c(k - 1)

        ' An all-zero mask is the starting state, and it yields the first combination.
        If Arrays_Sum(CList) = 0 Then
            For i = 0 To k - 1
                c(i) = -1
            Next i
        Else
            ' The mask is turned into ascending positions, so it must hold exactly k ones; more
            ' ones would overrun c.
            j = 0
            For i = 0 To N - 1
                If CList(i) = 1 Then
                    j += 1
                    c(j - 1) = i
                End If
            Next i
        End If
        NextCombination(c, N, k)
        ' ReDim without Preserve zeroes the mask before the new ones are written. Example N = 4, k
        ' = 2: (0,1,0,1) becomes (0,0,1,1).
        ReDim CList(N - 1)
        ' After the last combination c holds -1s, and the mask stays all zero, its starting state.
        If c(0) = -1 Then Exit Sub
        For i = 0 To k - 1
            j = c(i)
            CList(j) = 1
        Next i

    End Sub

End Module
