' General array helpers: a tab-separated text layout for a square matrix with labelled rows and
' columns, removal of one element from one-dimensional arrays, extraction of distinct integers,
' prefix searches over string arrays, sums, maxima, an index sequence, and overloads that set
' every element of arrays with one to four dimensions. The helpers do not call one another. The
' first prefix search cleans both its key and each element with Strings_StringWithoutJunk before
' comparing. MatrixToString signals input whose sizes do not match with Err.Raise(9999).
Imports System.Text

Public Module ArrayProcedures

    ''' <summary>
    ''' The header line is a blank cell of MaxIDLength spaces followed by each ID padded to that
    ''' width. Each later line starts with its padded ID and holds row j of M, so M(j, i) sits under
    ''' IDs(i). Cells are tab-separated, and the text ends with no trailing tab or line break.
    ''' </summary>
    Function MatrixToString(ByVal M(,) As Double, ByVal IDs() As String, ByVal NDigits As Integer) As String
        Dim i As Integer 'column
        Dim j As Integer 'row
        Dim MaxIDLength As Integer
        Dim NIDs As Integer = IDs.Length
        Dim StringForNumber As String
        Dim sb As StringBuilder
        MaxIDLength = 0
        'Input checking
        If UBound(M, 1) + 1 <> NIDs Then Err.Raise(9999)
        If UBound(M, 2) + 1 <> NIDs Then Err.Raise(9999)
        'Calcs
        For Each ID As String In IDs
            If ID.Length > MaxIDLength Then MaxIDLength = ID.Length
        Next
        ' NDigits from 0 to 6 sets a fixed number of decimals, and any other value falls back to
        ' four; with NDigits 2, 1.5 is written as 1.50.
        Select Case NDigits
            Case 0
                StringForNumber = "0"
            Case 1
                StringForNumber = "0.0"
            Case 2
                StringForNumber = "0.00"
            Case 3
                StringForNumber = "0.000"
            Case 4
                StringForNumber = "0.0000"
            Case 5
                StringForNumber = "0.00000"
            Case 6
                StringForNumber = "0.000000"
            Case Else
                StringForNumber = "0.0000"
        End Select
        sb = New StringBuilder
        ' The leading blank cell lines the header up with the row labels below it.
        sb.Append(Space(MaxIDLength) & vbTab)
        For i = 0 To NIDs - 1
            sb.Append(IDs(i).PadRight(MaxIDLength))
            If i < NIDs - 1 Then sb.Append(vbTab)
        Next
        sb.Append(vbCrLf)
        For j = 0 To NIDs - 1
            sb.Append(IDs(j).PadRight(MaxIDLength) & vbTab)
            For i = 0 To NIDs - 1
                sb.Append(Format(M(j, i), StringForNumber))
                If i < NIDs - 1 Then sb.Append(vbTab)
            Next
            If j < NIDs - 1 Then sb.Append(vbCrLf)
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Shifts the elements after index k down by one and shrinks the array by one, so {a, b, c}
    ''' with k 1 becomes {a, c}. ByRef lets the caller's variable take the new, shorter array that
    ''' ReDim Preserve makes. When k is the last index the loop does not run and the shrink alone
    ''' drops that element. A one-element array becomes empty.
    ''' </summary>
    Sub RemoveStringFromArray(ByRef x() As String, ByVal k As Integer)
        Dim i As Integer
        Dim n As Integer
        n = x.Length
        For i = k To n - 2
            x(i) = x(i + 1)
        Next
        ReDim Preserve x(n - 2)
    End Sub

    ''' <summary>
    ''' Same shift and shrink as RemoveStringFromArray, applied to a Double array.
    ''' </summary>
    Sub RemoveDoubleFromArray(ByRef x() As Double, ByVal k As Integer)
        Dim i As Integer
        Dim n As Integer
        n = x.Length
        For i = k To n - 2
            x(i) = x(i + 1)
        Next
        ReDim Preserve x(n - 2)
    End Sub

    ''' <summary>
    ''' Same shift and shrink as RemoveStringFromArray, applied to an Integer array.
    ''' </summary>
    Sub RemoveIntegerFromArray(ByRef x() As Integer, ByVal k As Integer)
        Dim i As Integer
        Dim n As Integer
        n = x.Length
        For i = k To n - 2
            x(i) = x(i + 1)
        Next
        ReDim Preserve x(n - 2)
    End Sub

    ''' <summary>
    ''' Returns the distinct values in the order they first appear; {3, 1, 3, 2, 1} gives {3, 1, 2}.
    ''' Each value is checked against all values kept so far, so time grows with the square of the
    ''' length.
    ''' </summary>
    Public Function IntegersInArray(ByVal a() As Integer) As Integer()
        Dim i As Integer
        Dim j As Integer
        Dim NIntegers As Integer
        Dim n As Integer
        Dim blnFound As Boolean
        Dim result() As Integer
        n = UBound(a, 1) + 1
        ReDim result(n - 1)
        For i = 0 To n - 1
            blnFound = False
            ' Only the first NIntegers slots are searched, so the zeros still in unused slots of
            ' result never count as a match.
            For j = 0 To NIntegers - 1
                If a(i) = result(j) Then
                    blnFound = True
                    Exit For
                End If
            Next j
            If Not blnFound Then
                NIntegers += 1
                result(NIntegers - 1) = a(i)
            End If
        Next i
        ' Trims the unused slots; an empty input gives an empty array.
        ReDim Preserve result(NIntegers - 1)
        Return result
    End Function

    ''' <summary>
    ''' Returns the index of the first element that starts with StringToFind once both have gone
    ''' through the same Strings_StringWithoutJunk call, or -1.
    ''' </summary>
    Function Arrays_IndexOfStringBeginningWithString(ByVal StringArray() As String, ByVal StringToFind As String) As Integer
        Dim i As Integer
        Dim n As Integer
        Dim TempString As String
        ' The prefix length is measured after StringToFind is cleaned.
        StringToFind = Strings_StringWithoutJunk(StringToFind, "SPACE", "TAB", "", "", "", "")
        n = StringToFind.Length
        ' An empty key after cleaning returns -1 at once; otherwise Left with length zero would
        ' match the first element.
        If StringToFind = "" Then Return -1
        For i = 0 To StringArray.Length - 1
            TempString = Strings_StringWithoutJunk(StringArray(i), "SPACE", "TAB", "", "", "", "")
            ' Left returns the whole string when it is shorter than n, so a shorter cleaned
            ' element never matches.
            If Left(TempString, n) = StringToFind Then Return i
        Next i
        Return -1
    End Function

    Function Arrays_Sum(ByRef x() As Double) As Double
        Dim t As Double
        For Each value As Double In x
            t += value
        Next
        Return t
    End Function

    ''' <summary>
    ''' The enumerator visits every element of both dimensions, so the result is the total of the
    ''' whole matrix.
    ''' </summary>
    Function Arrays_Sum(ByRef x(,) As Double) As Double
        Dim t As Double
        Dim en As IEnumerator = x.GetEnumerator()
        While en.MoveNext()
            t += CDbl(en.Current)
        End While
        Return t
    End Function

    Function Arrays_Sum(ByRef x() As Integer) As Integer
        Dim t As Integer
        For Each value As Integer In x
            t += value
        Next
        Return t
    End Function

    ''' <summary>
    ''' Compares raw strings with no cleaning, and an empty StringToFind matches the first element.
    ''' When nothing matches, the integer -1 is returned converted to the string "-1".
    ''' </summary>
    Function Arrays_StringFromArrayBeginningWith(ByRef StringArray() As String, ByVal StringToFind As String) As String
        Dim n As Integer
        Dim i As Integer
        n = Len(StringToFind)
        For i = 0 To UBound(StringArray)
            If Left(StringArray(i), n) = StringToFind Then Return StringArray(i)
        Next
        Return -1
    End Function

    ''' <summary>
    ''' An empty array returns Integer.MinValue, the starting value.
    ''' </summary>
    Function MaxArray(ByRef x() As Integer) As Integer
        Dim maxval As Integer = Integer.MinValue
        For Each value As Integer In x
            If value > maxval Then maxval = value
        Next value
        Return maxval
    End Function

    ''' <summary>
    ''' An empty array returns the starting value unchanged.
    ''' </summary>
    Function MaxArrayDouble(ByRef x() As Double) As Double
        Dim maxval As Double = -1.7976931348623151E+308
        For Each value As Double In x
            If value > maxval Then maxval = value
        Next value
        Return maxval
    End Function

    ''' <summary>
    ''' Returns {0, 1, ..., n-1}; n 3 gives {0, 1, 2}, and n 0 gives an empty array.
    ''' </summary>
    Function IndexedArray(ByVal n As Integer) As Integer()
        Dim x(n - 1) As Integer
        Dim i As Integer
        For i = 0 To n - 1
            x(i) = i
        Next
        Return x
    End Function

    ''' <summary>
    ''' Each FillArray overload runs every dimension from 0 to its UBound and assigns value to every
    ''' element.
    ''' </summary>
    Sub FillArray(ByRef A() As Integer, ByVal value As Integer)
        Dim i As Integer
        For i = 0 To UBound(A)
            A(i) = value
        Next i
    End Sub

    Sub FillArray(ByRef A(,) As Integer, ByVal value As Integer)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                A(i, j) = value
            Next j
        Next i
    End Sub

    Sub FillArray(ByRef A() As Double, ByVal value As Double)
        Dim i As Integer
        For i = 0 To UBound(A)
            A(i) = value
        Next i
    End Sub

    ''' <summary>
    ''' The Integer value is widened to Double on each assignment.
    ''' </summary>
    Sub FillArray(ByRef A() As Double, ByVal value As Integer)
        Dim i As Integer
        For i = 0 To UBound(A)
            A(i) = value
        Next i
    End Sub

    ''' <summary>
    ''' Three-dimensional Integer form; the innermost loop runs over the last dimension.
    ''' </summary>
    Sub FillArray(ByRef A(,,) As Integer, ByVal value As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                For k = 0 To UBound(A, 3)
                    A(i, j, k) = value
                Next k
            Next j
        Next i
    End Sub

    Sub FillArray(ByRef A(,,) As Double, ByVal value As Double)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                For k = 0 To UBound(A, 3)
                    A(i, j, k) = value
                Next k
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Four-dimensional form, with the same nesting extended by one loop.
    ''' </summary>
    Sub FillArray(ByRef A(,,,) As Integer, ByVal value As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                For k = 0 To UBound(A, 3)
                    For l = 0 To UBound(A, 4)
                        A(i, j, k, l) = value
                    Next l
                Next k
            Next j
        Next i
    End Sub

    Sub FillArray(ByRef A(,,,) As Double, ByVal value As Double)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        For i = 0 To UBound(A, 1)
            For j = 0 To UBound(A, 2)
                For k = 0 To UBound(A, 3)
                    For l = 0 To UBound(A, 4)
                        A(i, j, k, l) = value
                    Next l
                Next k
            Next j
        Next i
    End Sub

End Module
