Option Explicit On
Public Module Linear_Algebra

    ''' <summary>
    ''' Inverts a square matrix using the Gauss-Jordan method with full pivoting
    ''' </summary>
    ''' <param name="a">incoming matrix which will be inverted</param>
    ''' <returns>returns inverted matrix</returns>
    ''' <remarks>uses code adapted from Press, et al.</remarks>
    Public Function MatrixInverse_GaussJordan(ByVal a(,) As Double) As Double(,)
		' Inverts a copy of a, so the caller's matrix is left unchanged. The row count is taken
		' from dimension 0, and the matrix is assumed square. A singular matrix shows a message
		' box and returns Nothing instead of a matrix.
		Dim i As Integer
		Dim icol, irow As Integer

		Dim j, k, l, ll, n As Integer

		Dim dum, pivinv As Double

		Dim indxr(), indxc(), ipiv() As Integer

		Dim bb(,) As Double

		Dim row As Integer


		' Every loop below runs over row indices, so the column count must equal this.
		row = a.GetUpperBound(0) + 1
		ReDim indxr(row - 1)
		ReDim indxc(row - 1)
		ReDim ipiv(row - 1)
		ReDim bb(row - 1, row - 1)

		For j = 0 To row - 1
			For k = 0 To row - 1
				bb(j, k) = a(j, k)
			Next k
		Next j

		' ipiv(k) counts how often column k has been chosen as pivot: 0 means free, 1 means used.
		For j = 0 To row - 1
			ipiv(j) = 0
		Next j
		For i = 0 To row - 1 ' Main loop over columns to be reduced.

			dum = 0.0
			For j = 0 To row - 1 ' Outer loop of the search 

				' Rows whose index is an already pivoted column are left out of the pivot search.
				If ipiv(j) <> 1 Then
					For k = 0 To row - 1

						If (ipiv(k) = 0) Then

							'Initialize for the search 
							If (Math.Abs(bb(j, k)) >= dum) Then
								dum = Math.Abs(bb(j, k))
								irow = j
								icol = k
							End If

						ElseIf (ipiv(k) > 1) Then

							'issue error 
							MsgBox("Error:  matrix is singular")
							' A column chosen as pivot more than once means the matrix is
							' singular.
							Exit Function
						End If
					Next k
				End If
			Next j

			'we now have the pivot element so we interchange rows, if needed to put the pivot
			'on the diagonal. The columns are not physically interchanged, only relabeled
			ipiv(icol) = ipiv(icol) + 1
			' Swapping rows puts the pivot at (icol, icol), so later steps can address it on the
			' diagonal.
			If (irow <> icol) Then

				For l = 0 To row - 1
					dum = bb(irow, l)
					bb(irow, l) = bb(icol, l)
					bb(icol, l) = dum
				Next l

			End If

			' The swap is recorded so the column relabelling can be undone after the main loop.
			indxr(i) = irow
			indxc(i) = icol

			If (bb(icol, icol) = 0.0) Then
				MsgBox("error: matrix is singular")
				Exit Function
			End If

			'We now divide the pivot row by the pivot element so that the pivot element now =1
			pivinv = 1.0 / bb(icol, icol)
			' The diagonal is set to 1 before scaling, so it ends up holding pivinv. This builds
			' the inverse in place, column by column.
			bb(icol, icol) = 1
			For l = 0 To row - 1
				bb(icol, l) = bb(icol, l) * pivinv
			Next l

			'Next we reduce the rows, except for the PIVOT one
			For ll = 0 To row - 1
				If (ll <> icol) Then
					dum = bb(ll, icol)
					' Zeroing first means the subtraction leaves -dum*pivinv here, which is the
					' inverse entry for this cell.
					bb(ll, icol) = 0
					For l = 0 To row - 1
						bb(ll, l) = bb(ll, l) - bb(icol, l) * dum
					Next l
				End If
			Next ll

		Next i
		'This is the end of the main loop over columns of the reduction. It only remains
		'  to unscramble the solution in view of the column interchanges. We do this by
		'  interchanging pairs of columns in the reverse order that the permutation built
		'  up.

		For l = row - 1 To 0 Step -1
			' Columns are swapped back in reverse order of the row swaps. Any other order gives a
			' permuted inverse.
			If (indxr(l) <> indxc(l)) Then
				For k = 0 To row - 1
					dum = bb(k, indxr(l))
					bb(k, indxr(l)) = bb(k, indxc(l))
					bb(k, indxc(l)) = dum
				Next k
			End If
		Next l
		' bb now holds the inverse of a.
		Return bb
	End Function

    ''' <summary>
    ''' Returns an the inverted matrix of matrix 'MatrixA'
    ''' </summary>
    ''' <param name="MatrixA">The matrix that will be inverted.</param>
    ''' <returns>Returns the inverted matrix.</returns>
    ''' <remarks>(Non destructive)</remarks>
    Public Function MatrixInverse_GaussElimination(ByVal MatrixA(,) As Double) As Double(,)

		' Inverts by reducing the augmented matrix [A | I] until the left half is the identity.
		' The right half then holds the inverse. MatrixA is only read.
		Dim Counter, CounterJ, CounterK, row As Integer
		Dim i, d As Double
		'0 self written variables
		Dim Holder, cnt As Integer
		Dim returnValue(,) As Double

		'1 square matrix
		row = MatrixA.GetUpperBound(0) + 1

		' Square input is assumed; only the row count of MatrixA is used.
		ReDim returnValue(row - 1, row - 1)

		'2 construct an augmented matrix
		Dim augmentedMatrix(row - 1, 2 * row - 1) As Object

		'First Half of Augmented Matrix
		For CounterK = 0 To row - 1
			For CounterJ = 0 To row - 1
				augmentedMatrix(CounterJ, CounterK) = MatrixA(CounterJ, CounterK)
			Next CounterJ
		Next CounterK
		'End First Half of matrix

		'Identity matrix (2nd half of augmented matrix
		For Counter = 0 To row - 1
			' Column Counter + row is the identity part for row Counter.
			augmentedMatrix(Counter, Counter + row) = 1
		Next Counter
		'End Identity matrix - Augmented matrix is now created

		'3 row transformations if necessary - ie, the element (counter) is equal to 0.
		For cnt = 0 To row - 1

			' A zero diagonal is replaced by swapping in the first row below it that has a nonzero
			' entry in this column.
			If augmentedMatrix(cnt, cnt) = 0 Then

				For Counter = cnt + 1 To row - 1

					If augmentedMatrix(Counter, cnt) <> 0 Then
						Holder = Counter
						Exit For
					End If

				Next Counter

				For CounterJ = cnt To (row * 2) - 1
					d = augmentedMatrix(cnt, CounterJ)
					augmentedMatrix(cnt, CounterJ) = augmentedMatrix(Holder, CounterJ)
					augmentedMatrix(Holder, CounterJ) = d
				Next CounterJ

			End If

			' i is the pivot; the working row is divided by it, so the pivot becomes 1.
			i = augmentedMatrix(cnt, cnt)

			'divide current working row by i
			For Counter = cnt To 2 * row - 1
				augmentedMatrix(cnt, Counter) = augmentedMatrix(cnt, Counter) / i
			Next Counter

			'Add in current working row to facilitate the zeroing of the matrix
			For Counter = 0 To row - 1

				' The pivot row itself is skipped. The counter steps past it, or the loop ends
				' when the pivot is the last row.
				If Counter = cnt And Counter = row - 1 Then
					Exit For
				ElseIf Counter = cnt And Counter < row Then
					Counter = Counter + 1
				End If

				'0 Find row ++ before && after
				If augmentedMatrix(Counter, cnt) <> 0 Then

					' The pivot is already 1 here, so i is simply the entry to be eliminated.
					i = augmentedMatrix(Counter, cnt) / augmentedMatrix(cnt, cnt)
					For CounterK = cnt To 2 * row - 1
						augmentedMatrix(Counter, CounterK) = augmentedMatrix(Counter, CounterK) - (augmentedMatrix(cnt, CounterK) * i)
					Next CounterK

				End If

			Next Counter

		Next cnt
		' The right half of the augmented matrix is copied out as the inverse.
		For Counter = 0 To row - 1
			For CounterJ = 0 To row - 1
				returnValue(Counter, CounterJ) = augmentedMatrix(Counter, row + CounterJ)
			Next CounterJ
		Next Counter
		Return returnValue
	End Function


	''' <summary>
	''' Routine forms the matrix multiplication of two matrices.
	''' </summary>
	''' <param name="A">input matrix A (nXm)</param>
	''' <param name="B">input matrix B (nXm)</param>
	''' <returns> A(nxp) = B(nxm) * C(mxp)</returns>
	Public Function MatrixProduct(ByVal A(,) As Double, ByVal B(,) As Double) As Double(,)

		' Multiplies A (n x m) by B (m x p) into an n x p result. The column count of A must equal
		' the row count of B, or error 9999 is raised.
		Dim row, col, dim_ As Integer
		Dim maxRow As Integer = A.GetUpperBound(0)
		Dim maxDim_ As Integer = A.GetUpperBound(1)
		Dim maxDimB As Integer = B.GetUpperBound(0)
		Dim maxCol As Integer = B.GetUpperBound(1)

		Dim returnValue(,) As Double

		ReDim returnValue(maxRow, maxCol)
		' The result array is allocated before this check, but nothing is written to it on a
		' mismatch.
		If (maxDim_ <> maxDimB) Then
			Err.Raise(9999)
		End If

		For row = 0 To maxRow
			For col = 0 To maxCol
				returnValue(row, col) = 0
				For dim_ = 0 To maxDim_
					returnValue(row, col) = returnValue(row, col) + A(row, dim_) * B(dim_, col)
				Next
			Next
		Next

		Return returnValue

	End Function


	''' <summary>
	''' Routine forms the matrix multiplication of two matrices.
	''' </summary>
	''' <param name="A">input matrix A (nXm)</param>
	''' <param name="B">input matrix B (nXm)</param>
	''' <returns> A(nxp) = B(nxm) * C(mxp)</returns>
	Public Function MatrixProduct(ByVal A(,) As Double, ByVal B() As Double) As Double()

		' Matrix-vector product: A (n x m) times B (length m) gives a vector of length n.
		Dim row, dim_ As Integer
		Dim maxRow As Integer = A.GetUpperBound(0)
		Dim maxDim_ As Integer = A.GetUpperBound(1)
		Dim maxDimB As Integer = B.GetUpperBound(0)
		Dim returnValue(maxRow) As Double

		' The length of B must match the column count of A, or error 9999 is raised.
		If (maxDim_ <> maxDimB) Then
			Err.Raise(9999)
		End If

		For row = 0 To maxRow
			returnValue(row) = 0
			For dim_ = 0 To maxDim_
				returnValue(row) = returnValue(row) + A(row, dim_) * B(dim_)
			Next
		Next

		Return returnValue

	End Function

	''' <summary>
	''' Transpose rows of matrix into columns
	''' </summary>
	''' <param name="A">nxm matrix</param>
	''' <returns>return value is mxn matrix</returns>
	Public Function TransposeMatrix(ByVal A(,) As Double) As Double(,)

		' Element (r, c) moves to (c, r); a 2 x 3 input gives a 3 x 2 result.
		Dim maxRow, maxCol As Integer
		Dim row, col As Integer
		Dim returnvalue(,) As Double

		maxRow = A.GetUpperBound(0)
		maxCol = A.GetUpperBound(1)
		ReDim returnvalue(maxCol, maxRow)

		For row = 0 To maxRow
			For col = 0 To maxCol
				returnvalue(col, row) = A(row, col)
			Next
		Next

		Return returnvalue

	End Function

End Module
