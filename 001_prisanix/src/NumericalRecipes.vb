'	This code is based on the algorithms provided in the book 
'	"Numerical Recipes in C", Cambridge University Press

Option Explicit On

Public Module NumericalRecipes

#Region " ALGORITHMS for SPECIAL FUNCTIONS"

#Region "Polynomial Interpolation & Extrapolation"


	'
	' Routine which computes polynomials of nth order from a table of points contained
	' GIVEN:
	'    start = start index into xa & ya arrays of interest
	'    xa = array of dependent variables
	'    ya = array of independent variables
	'    n = desired ORDER of the polynomial (n+1 also is the # of points)
	'    x = point to be estimated
	' RETURNED:
	'    value of y at point x
	'    dy = error estimate
	'
	Public Function PolynomialInterpolation(ByVal start As Integer, ByVal xa() As Double, ByVal ya() As Double, _
														ByVal n As Integer, ByVal x As Double, ByRef dy As Double) As Double

		' Neville's algorithm over the n table points xa(start) to xa(start + n - 1). c and d use
		' indices 1 to n.
		Dim ns, i, m As Integer
		Dim dif, dift, den, ho, hp, w As Double
		Dim c(n), d(n) As Double

		' ns is the 1-based position of the table point closest to x. Its y value seeds the
		' estimate.
		ns = 1
		dif = Math.Abs(x - xa(start + 1 - 1))
		For i = 1 To n
			dift = Math.Abs(x - xa(start + i - 1))
			If dift < dif Then
				ns = i
				dif = dift
			End If
			c(i) = ya(start + i - 1)
			d(i) = ya(start + i - 1)
		Next

		PolynomialInterpolation = ya(ns + start - 1)
		ns = ns - 1
		For m = 1 To n - 1
			For i = 1 To n - m
				ho = xa(start + i - 1) - x
				hp = xa(start + i + m - 1) - x
				' c and d hold the differences between successive columns of the Neville tableau.
				w = c(i + 1) - d(i)
				den = ho - hp
				' Two equal abscissas give a zero denominator, and error 9999 is raised.
				If den = 0 Then Err.Raise(9999)
				den = w / den
				d(i) = hp * den
				c(i) = ho * den
			Next i
			' The path through the tableau stays as centred on ns as possible. The last correction
			' dy is returned as the error estimate.
			If 2 * ns < n - m Then
				dy = c(ns + 1)
			Else
				dy = d(ns)
				ns = ns - 1
			End If
			PolynomialInterpolation = PolynomialInterpolation + dy
		Next m
	End Function


	''' <summary>
	''' Same scheme as PolynomialInterpolation, but it reads the points xa(start + 1) to xa(start +
	''' n).
	''' </summary>
	Public Function PolynomialInterpolation1(ByVal start As Integer, ByVal xa() As Double, ByVal ya() As Double, _
														ByVal n As Integer, ByVal x As Double, ByRef dy As Double) As Double

		Dim ns, i, m As Integer
		Dim dif, dift, den, ho, hp, w As Double
		Dim c(n), d(n) As Double

		ns = 1
		dif = Math.Abs(x - xa(start + 1))
		For i = 1 To n
			dift = Math.Abs(x - xa(start + i))
			If dift < dif Then
				ns = i
				dif = dift
			End If
			c(i) = ya(start + i)
			d(i) = ya(start + i)
		Next

		PolynomialInterpolation1 = ya(ns + start)
		ns = ns - 1
		For m = 1 To n - 1
			For i = 1 To n - m
				ho = xa(start + i) - x
				hp = xa(start + i + m) - x
				w = c(i + 1) - d(i)
				den = ho - hp
				If den = 0 Then Err.Raise(9999)
				den = w / den
				d(i) = hp * den
				c(i) = ho * den
			Next i
			If 2 * ns < n - m Then
				dy = c(ns + 1)
			Else
				dy = d(ns)
				ns = ns - 1
			End If
			PolynomialInterpolation1 = PolynomialInterpolation1 + dy
		Next m
	End Function

#End Region

#Region "Minimization or Maximization of Functions"

#Region "Downhill Simplex Method in Multidimensions"

	' Multidimensional minimization of the function by the downhill
	' simplex method of Nelder and Mead.

	' Input:
	'   p is a (MDIM+1)x(MDIM) array made by specifying MDIM+1 vectors each of
	'       dimension MDIM as the vertices of the starting simplex. One of the vectors p(0)...pMDIM
	'       should be a point. Others are at a typical distance away, perhaps in the i-th
	'       direction of MDIM unit vectors by the minimization
	'   ftol is the convergence requirement on the function values
	'   MaxNFunc is the maximum number of times to call FunctionToOptimize
	'   FunctionToOptimize is the name of the function being minimized
	'
	' Output
	'   True if successful, else false
	'   p is the best-guess minimum of FunctionToOptimize
	'   y are the function values at the vertices of the simplex p
	'   nfunc is the # of times FunctionToOptimize was actually called

	Public Function DownhillSimplex(ByRef p(,) As Double, _
		   ByVal ftol As Double, ByVal MaxNFunc As Integer, _
		   ByVal FunctionToOptimize As GenericFunction) As Boolean

		' p holds one vertex per row and one coordinate per column. y(0) and y(1) are read
		' directly, so one dimension (two vertices) is enough. The initial NPTS
		' evaluations are not counted in nfunc.
		Dim i, ihi, ilo, inhi, j, nfunc As Integer
		Dim MDIM, NPTS As Integer
		Dim ysave, ytry, rtol As Double
		Dim y() As Double
		Dim psum() As Double
		Dim pTemp() As Double

		MDIM = p.GetUpperBound(1) + 1
		NPTS = MDIM + 1 ' # of vertices in the simplex

		ReDim pTemp(MDIM - 1)
		ReDim y(NPTS - 1)

		For i = 0 To NPTS - 1
			For j = 0 To MDIM - 1
				pTemp(j) = p(i, j)
			Next
			y(i) = FunctionToOptimize(pTemp) ' evaluate function at simplex points and store in y
		Next

		' psum is the per-coordinate sum over all vertices, not the mean. amotry keeps it in step
		' when it replaces a vertex.
		psum = GET_PSUM(p, MDIM, NPTS) ' find centroid of simplex p

		nfunc = 0

		Do
			ilo = 0

			' first determine which point is the highest (worse), next-highest, and lowest
			' (best) by looping over the points in the simplex
			If y(0) > y(1) Then
				ihi = 0 ' ihi = index of highest (worst) point
				inhi = 1 ' inhi = index of next-highest point
			Else
				ihi = 1
				inhi = 0
			End If

			For i = 0 To NPTS - 1
				' ilo = index of lowest (best) point
				If y(i) <= y(ilo) Then ilo = i
				If y(i) > y(ihi) Then
					inhi = ihi
					ihi = i
				ElseIf y(i) > y(inhi) And i <> ihi Then
					inhi = i
				End If
			Next

			' compute the fractional range from highest to lowest and return
			' if satisfactory
			rtol = 2 * Math.Abs(y(ihi) - y(ilo)) / (Math.Abs(y(ihi)) + Math.Abs(y(ilo) + 1.0E-10))
			' rtol is the relative spread between worst and best. For example, y(ihi) = 1.02 and
			' y(ilo) = 1.00 give about 0.0198. The 1e-10 keeps the denominator nonzero when both
			' values are zero.
			If rtol < ftol Then ' if returning, put best point & value in slot 1
				Sorting.SwapDoubles(y(0), y(ilo))
				For i = 0 To MDIM - 1
					Sorting.SwapDoubles(p(0, i), p(ilo, i))
				Next
				Return True
			End If

			' The limit is checked before the next round, so nfunc can exceed MaxNFunc by one
			' iteration's evaluations.
			If nfunc > MaxNFunc Then Return False
			' Two evaluations are charged up front. The final Else refunds one when only the
			' reflection was tried.
			nfunc = nfunc + 2

			' begin a new iteration. first extrapolate by a factor of 1.0 through the face
			' of the simplex across from the high point i.e., reflect the simplex from the
			' high point
			ytry = amotry(p, y, psum, MDIM, ihi, -1.0, FunctionToOptimize)

			' A reflection better than the best vertex is followed by a doubled step in the same
			' direction.
			If ytry <= y(ilo) Then
				' gives a result better than the best point so try an additional extrapolation
				' by a factor of 2
				ytry = amotry(p, y, psum, MDIM, ihi, 2.0, FunctionToOptimize)
			ElseIf ytry >= y(inhi) Then
				' the reflected point isn't better than the second-worst point so look for an
				' intermediate lower point i.e., do a 1-dimensional contraction
				ysave = y(ihi)
				ytry = amotry(p, y, psum, MDIM, ihi, 0.5, FunctionToOptimize)
				If ytry >= ysave Then
					' can't seem to get rid of that high point. Better contract around the lowest
					' (best) point
					For i = 0 To NPTS - 1
						' The best vertex stays fixed; every other vertex moves halfway toward it.
						If i <> ilo Then
							For j = 0 To MDIM - 1
								p(i, j) = 0.5 * (p(i, j) + p(ilo, j))
								pTemp(j) = p(i, j)
							Next
							y(i) = FunctionToOptimize(pTemp)
						End If
					Next ' contraction loop

					' After the shrink every vertex has moved, so psum is rebuilt rather than
					' updated.
					nfunc = nfunc + MDIM
					' recompute psum
					psum = GET_PSUM(p, MDIM, NPTS)
				End If
			Else
				' correct for evaluation
				nfunc = nfunc - 1
			End If
		Loop While True ' Convergence check
	End Function

	'
	' Multidimensional minimization of the function by the downhill
	' simplex method of Nelder and Mead.

	' Input:
	'   p is a (MDIM+1)x(MDIM) array made by specifying MDIM+1 vectors each of
	'       dimension MDIM as the vertices of the starting simplex. One of the vectors p(0)...pMDIM
	'       is a typical point. Others are at a typical distance away, perhaps in the i-th
	'       direction of MDIM unit vectors by the minimization
	'   ftol is the convergence requirement on the function values
	'   MaxNFunc is the maximum number of times to call GenericFunction
	'   GenericFunction is the name of the function being minimized
	'
	' Output
	'   True if successful, else false
	'   p is the best-guess minimum of GenericFunction
	'   y are the function values at the vertices of the simplex p
	'   nfunc is the # of times GenericFunction was actually called

	Public Function DownhillSimplex2(ByRef p(,) As Double, ByVal ftol As Double, ByVal MaxNFunc As Integer, ByVal FunctionToOptimize As GenericFunction) As Boolean


		' Same steps, counting and exit rules as DownhillSimplex.
		Dim i, ihi, ilo, inhi, j, nfunc As Integer
		Dim MDIM, NPTS As Integer
		Dim ysave, ytry, rtol As Double
		Dim y() As Double
		Dim psum() As Double
		Dim pTemp() As Double

		MDIM = p.GetUpperBound(1) + 1
		NPTS = MDIM + 1 ' # of vertices in the simplex

		ReDim pTemp(MDIM - 1)
		ReDim y(NPTS - 1)

		For i = 0 To NPTS - 1
			For j = 0 To MDIM - 1
				pTemp(j) = p(i, j)
			Next
			y(i) = FunctionToOptimize(pTemp) ' evaluate function at simplex points and store in y
		Next
		psum = GET_PSUM(p, MDIM, NPTS) ' find centroid of simplex p

		nfunc = 0

		Do
			ilo = 0

			' first determine which point is the highest (worse), next-highest, and lowest
			' (best) by looping over the points in the simplex
			If y(0) > y(1) Then
				ihi = 0 ' ihi = index of highest (worst) point
				inhi = 1 ' inhi = index of next-highest point
			Else
				ihi = 1
				inhi = 0
			End If

			For i = 0 To NPTS - 1
				' ilo = index of lowest (best) point
				If y(i) <= y(ilo) Then ilo = i
				If y(i) > y(ihi) Then
					inhi = ihi
					ihi = i
				ElseIf y(i) > y(inhi) And i <> ihi Then
					inhi = i
				End If
			Next

			' compute the fractional range from highest to lowest of simplex points about f(x)
			' if satisfactory then return
			rtol = 2 * Math.Abs(y(ihi) - y(ilo)) / (Math.Abs(y(ihi)) + Math.Abs(y(ilo) + 1.0E-10))
			If rtol < ftol Then ' if returning, put best point & value in slot 1
				Sorting.SwapDoubles(y(0), y(ilo))
				For i = 0 To MDIM - 1
					Sorting.SwapDoubles(p(0, i), p(ilo, i))
				Next
				Return True
			End If
			' check for too many iterations
			If nfunc > MaxNFunc Then Return False
			nfunc = nfunc + 2

			' begin a new iteration. first extrapolate by a factor of 1.0 through the face
			' of the simplex across from the high point i.e., reflect the simplex from the
			' high point
			ytry = amotry(p, y, psum, MDIM, ihi, -1.0, FunctionToOptimize)

			If ytry <= y(ilo) Then
				' gives a result better than the best point so try an additional extrapolation
				' by a factor of 2
				ytry = amotry(p, y, psum, MDIM, ihi, 2.0, FunctionToOptimize)
			ElseIf ytry >= y(inhi) Then
				' the reflected point isn't better than the second-worst point so look for an
				' intermediate lower point i.e., do a 1-dimensional contraction
				ysave = y(ihi)
				ytry = amotry(p, y, psum, MDIM, ihi, 0.5, FunctionToOptimize)
				If ytry >= ysave Then
					' can't seem to get rid of that high point. Better contract around the lowest
					' (best) point
					For i = 0 To NPTS - 1
						If i <> ilo Then
							For j = 0 To MDIM - 1
								p(i, j) = 0.5 * (p(i, j) + p(ilo, j))
								pTemp(j) = p(i, j)
							Next

							y(i) = FunctionToOptimize(pTemp)
						End If
					Next

					nfunc = nfunc + MDIM
					' recompute psum
					psum = GET_PSUM(p, MDIM, NPTS)
				End If
			Else
				' correct for evaluation
				nfunc = nfunc - 1
			End If
		Loop While True ' Convergence check

	End Function

	'*********************************************************************************
	' Extrapolates by factor fac from end of simplex across from the end point, tries it and replaces
	' the end point if the new point is better.
	'*********************************************************************************
	Private Function amotry(ByRef p(,) As Double, ByRef y() As Double, _
			 ByRef psum() As Double, ByRef ndim As Integer, _
			 ByRef ihi As Integer, ByRef fac As Double, _
			 ByVal FunctionToOptimize As GenericFunction)

		Dim fac1, fac2, ytry As Double
		Dim j_index, i_index As Integer
		Dim ptry() As Double

		ReDim ptry(ndim)

		' This is the trial point along the line from p(ihi) through the centroid of the other
		' vertices. With ndim = 2 and fac = -1, fac1 = 1 and fac2 = 2, so ptry = psum - 2 *
		' p(ihi). fac = 2 expands the step and fac = 0.5 contracts it.
		fac1 = (1 - fac) / ndim
		fac2 = fac1 - fac
		For j_index = 0 To ndim - 1
			ptry(j_index) = psum(j_index) * fac1 - p(ihi, j_index) * fac2
		Next
		'
		' now evaluate the function at this trial point
		' Perturb parameter if identical points
		'
		For i_index = 0 To ndim
			For j_index = 0 To ndim - 1
				If ptry(j_index) = p(i_index, j_index) Then
					ptry(j_index) = ptry(j_index) * (1 + (0.5 - RandomNumbers.RandomDouble()) * 0.00000001)
				End If
			Next
		Next
		'*******************************************************
		' Evaluate Function at trial point
		ytry = FunctionToOptimize(ptry)
		'*******************************************************

		If ytry < y(ihi) Then
			' if it's better than the highest point
			' , then replace
			y(ihi) = ytry

			' psum must be updated before p(ihi) is overwritten, because the difference uses the
			' old vertex.
			For j_index = 0 To ndim - 1
				psum(j_index) = psum(j_index) + (ptry(j_index) - p(ihi, j_index))
				p(ihi, j_index) = ptry(j_index)
			Next
		End If

		' ytry is returned even when the point was rejected, so the caller can compare it with
		' y(ilo) and y(inhi).
		Return ytry
	End Function

	'
	'   To recompute PSUM
	'
	Public Function GET_PSUM(ByVal p(,) As Double, _
			 ByVal ndim As Integer, ByVal npts As Integer) As Double()
		' Returns the sums of each coordinate over npts vertices. Callers rely on the sum, not the
		' mean.
		Dim n, m As Integer
		Dim sum As Double
		Dim psum(ndim - 1) As Double

		For n = 0 To ndim - 1
			sum = 0
			For m = 0 To npts - 1
				sum += p(m, n)
			Next
			psum(n) = sum
		Next
		Return psum
	End Function

#End Region


#Region "Single Function Minimizers Requiring Derivatives"

#Region " Golden Section Search for Optimum"
	'
	' Given a function to optimize, a bracketing triplet of abscissas ax, bx, cx
	' (such that bx is between ax and cx, and func(bx) is less than either func(ax) or func(cx),
	' this routine performs a golden section search for the optimum,
	' isolating it to a fractional precision of about tol.

	' If strMinMax = "MIN" then comp a local Minimum. If strMinMax = "MAX" comp a local Maximum
	' The abscissa x that is returned is xmin, that gives the optimum of func.
	Public Function GoldenOptimum(ByVal strMinMax As String, ByVal func As GenericFunction, ByVal ParametersIn() As Double, ByVal ax As Double, ByVal bx As Double, ByVal cx As Double, ByVal tol As Double) As Double


		' Parameters(0) carries the trial abscissa. ParametersIn is shifted up by one behind it.
		Dim Parameters() As Double
		' R and C = 1 - R (about 0.382) split each bracket in golden-section proportion.
		Const R = 0.61803399
		Dim C As Double
		Dim x0, x1, x2, x3, f1, f2 As Double
		Dim i As Integer ' current index of Parameters
		Dim MinMaxFactor As Integer

		ReDim Parameters(ParametersIn.GetUpperBound(0) + 1)

		For i = 1 To Parameters.GetUpperBound(0)
			Parameters(i) = ParametersIn(i - 1)
		Next
		' For MAX the function is negated, so the same minimizing loop finds a maximum. The match
		' is case-sensitive, and any other string raises error 9999.
		Select Case strMinMax
			Case "MAX"
				MinMaxFactor = -1
			Case "MIN"
				MinMaxFactor = 1
			Case Else
				Err.Raise(9999)
		End Select

		C = 1 - R
		x0 = ax ' starting points
		x3 = cx
		' The new interior point goes into the larger segment. For example, ax = 0, bx = 1 and cx
		' = 3 give x1 = 1 and x2 = 1 + 0.382 * 2 = 1.764.
		If Math.Abs(cx - bx) > Math.Abs(bx - ax) Then
			x1 = bx
			x2 = bx + C * (cx - bx)
		Else
			x2 = bx
			x1 = bx - C * (bx - ax)
		End If

		' f(x1) < f(x2) for minimization
		Parameters(0) = x1
		f1 = MinMaxFactor * func(Parameters)
		Parameters(0) = x2
		f2 = MinMaxFactor * func(Parameters)

		' The search stops when the bracket is narrower than tol times the size of the interior
		' points. The 1e-10 gives an absolute floor for optima near zero.
		Do While Math.Abs(x3 - x0) > tol * (Math.Abs(x1) + Math.Abs(x2)) + 1.0E-10
			' The better interior point is kept and the bracket shrinks toward it. Each pass costs
			' one evaluation.
			If f2 < f1 Then
				x0 = x1
				x1 = x2
				x2 = R * x1 + C * x3
				f1 = f2
				Parameters(0) = x2
				f2 = MinMaxFactor * func(Parameters)
			Else
				x3 = x2
				x2 = x1
				x1 = R * x2 + C * x0
				f2 = f1
				Parameters(0) = x1
				f1 = MinMaxFactor * func(Parameters)
			End If

		Loop


		' The abscissa of the better interior point is returned, not its function value.
		If f1 < f2 Then
			GoldenOptimum = f1
			GoldenOptimum = x1
		Else
			GoldenOptimum = f2
			GoldenOptimum = x2
		End If
	End Function

#End Region

#End Region

#End Region

#End Region

#Region "MATRIX TOOLS"

#Region "Solve Linear Equations"

	''' <summary>
	''' Solves a problem of linear equations with just as many equations as unknowns, by Gauss-Jordan elimination
	''' </summary>
	''' <param name="a">left-hand side of linear equations; square matrix (N x N elements), input, destroyed on output. Each row is one linear equiation, the N unknowns are the columns. The matrix is transformed such that the last column contains the answer.</param>
	''' <remarks>As used in "Numerical Recipes in C" Second Edition (William H. Press et al.) p.30</remarks>
	Public Sub SolveLinearEquations(ByRef a(,) As Double)
		' a must have N rows and N + 1 columns. Column N holds the right-hand side and ends up
		' holding the solution, while the left block becomes the identity.
		Dim i, j, N, k As Integer
		Dim pivInverse, q As Double

		'Because there are as many equations as unknowns, matrices A and B must have the same number of ROWS (first dimension)
		'here use just matrix A
		N = a.GetUpperBound(0) + 1

		For i = 0 To N - 1
			'Find pivot element
			k = i
			For j = i + 1 To N - 1
				' Partial pivoting picks the row, at or below i, with the largest magnitude in
				' column i.
				If (Math.Abs(a(j, i))) > (Math.Abs(a(k, i))) Then k = j
			Next j

			'Interchange rows and eventually columns
			If i <> k Then
				' The loop runs to N inclusive, so the right-hand side column moves with its row.
				For j = 0 To N
					q = a(i, j)
					a(i, j) = a(k, j)
					a(k, j) = q
				Next
			End If

			' A zero pivot is not checked here; Double division by zero gives Infinity, which then
			' spreads.
			pivInverse = 1 / a(i, i)

			For j = 0 To N
				'Divide pivot row by pivot element.
				a(i, j) = a(i, j) * pivInverse
			Next

			' Rows above and below the pivot are both eliminated (Gauss-Jordan), so no back
			' substitution is needed.
			For j = 0 To N - 1
				If j <> i Then
					q = a(j, i)
					'Eliminate column by subtracting row
					For k = 0 To N
						a(j, k) = a(j, k) - (q * a(i, k))
					Next
				End If
			Next

		Next i
	End Sub

#End Region

#Region " Gauss-Jordan Inverse Method"


#End Region

#End Region


#Region "NUMERICAL INTEGRATION"

#Region " Recursive Trapezoidal Rule"

	' *****************************************************************************
	' *****************************************************************************
	'       DERIVED FROM PRESS, et al., 'NUMERICAL RECIPES IN C', Cambridge
	'                   UNIVERSITY PRESS, PAGES 140-143
	' *****************************************************************************
	'     Integrate Function FunctionToIntegrate in terms of the abscissa (x)
	'     from x=a to x=b. The subroutine Integral computes the integral by calling
	'     the function func n times. The function has the form
	'               y=FunctionToIntegrate(x)
	'                   where x is the abscissa and y is some function
	'     f = input approximation of integral
	' *****************************************************************************

	Public Delegate Function GenericFunction(ByVal Parameters() As Double) As Double

	Public Function IntegrateFunction(ByVal a As Double, _
		ByVal b As Double, ByVal FunctionToIntegrate As GenericFunction, _
		Optional ByVal ParametersIn() As Double = Nothing) As Double

		' c is Static but is reassigned at level 1 of every call, so the previous call's value is
		' never used.
		Static c As Double
		Dim s, x, del, olds, eps, T1, T2, dum, errEstimate As Double
		Dim i, j, k, index1, NMAXp, NMAX, KM, M, n As Integer
		Dim cArray() As Double
		Dim hArray() As Double
		Dim Parameters() As Double

		' Parameters(0) receives the abscissa, and the caller's parameters follow from index 1.
		If ParametersIn Is Nothing Then n = 0 Else n = ParametersIn.GetLength(0)
		ReDim Parameters(n)

		For i = 1 To n
			Parameters(i) = ParametersIn(i - 1)
		Next

		' Convergence is relative: the extrapolation error must fall below 1e-4 times the result.
		eps = 0.0001					' converge to eps %
		NMAXp = 14
		NMAX = NMAXp + 1
		' K is the number of most recent estimates fed to the extrapolation.
		K = 5									' number of points to be used in the extrapolation

		ReDim cArray(NMAX - 1)
		ReDim hArray(NMAX)

		' hArray holds the squared step relative to level 1. Each level divides the step by 3, so
		' the trapezoidal error, proportional to h squared, drops by 9.
		hArray(0) = 1.0
		For i = 1 To NMAXp
			index1 = i
			x = 0
			olds = 0
			s = 0

			If index1 = 1 Then
				' initial trapezoidal estimate of the integral
				' given one trapezoidal estimate we can improve upon this estimate by
				' successively adding more trapezoids between points that are already there
				' if we add more points than the 3^(n-1) points already visited, the spacing
				' remains constant. Only the weights change. These weights are 1/3 for points
				' already visited and 4/3 for the new points.  If we add 2 x N points, the weight
				' of the already visited points are halved and set equal to 0.5 x N x weight.

				' initial trapezoidal (single stripe)
				' after starting with the single stripe trapezoid rule with interior point on
				' the average, add N tripling estimates.
				x = 0.5 * (a + b)
				Parameters(0) = x
				s = FunctionToIntegrate(Parameters)

				c = (b - a) * s
			Else
				' Level i has M = 3^(i-2) old strips, and each gains two new midpoints. For
				' example, at i = 2 the points are a + (b-a)/6 and a + 5(b-a)/6, beside the old
				' midpoint. The old sum is reused through c = (c + (b-a)*s/M)/3.
				M = 1
				For j = 1 To index1 - 2
					M = M * 3
				Next

				KM = M			 ' number of strips
				T1 = (b - a) / (3 * KM)			 ' step size
				DEL = T1 + T1									 ' X(I+1)-X(I)

				' The new points in each old strip sit at offsets T1/2 and 5*T1/2, on either side
				' of the old midpoint at 3*T1/2.
				x = a + 0.5 * T1							' first term
				s = 0												 ' contribution below

				' compute contribution and increment
				' T1 added for every other point and 2*T1 for every other
				' function evaluation.

				For j = 1 To M

					' first point is specific, then TWICE the step size between
					' subsequent points
					Parameters(0) = x
					dum = FunctionToIntegrate(Parameters)					' first in this series
					s = s + dum

					' DEL = 2 * T1 skips over the old midpoint already counted in c.
					x = x + DEL
					Parameters(0) = x
					dum = FunctionToIntegrate(Parameters)					' second in this series
					s = s + dum

					' for every step, x is incremented by 3*T1
					x = x + T1
				Next
				' get the estimate for an error less
				' new estimate for increasing trapezoid  pts
				' from previous estimate

				c = (c + (b - a) * s / KM) / 3.0
			End If

			' Only a positive, finite estimate is accepted; otherwise error 9999 is raised.
			If c <= 0 Or Double.IsInfinity(c) Then Err.Raise(9999)

			' Once K estimates exist, entries i - K to i - 1 are extrapolated to zero step size.
			cArray(i - 1) = c

			' Now that K points have been evaluated, we can use polynomial extrapolation to
			' estimate the error (for trapezoidal rule error est propto N^(-2)).
			' Here is where the interpolation is used.  When interpolating, x=0 since
			' we are evaluating step H=0 (i.e., as number of interations --> infinity)
			' or at zero error estimate

			If (i >= K) Then
				IntegrateFunction = PolynomialInterpolation_TrapezoidalRule1(i - K, hArray, cArray, K, 0, errEstimate)

				' if converged
				If Math.Abs(errEstimate) < eps * Math.Abs(IntegrateFunction) Then
					' The function result already holds the extrapolated value when this exit is
					' taken.
					Exit Function
				End If

			End If
			' hArray(i)=H(i-1)/9
			hArray(i) = hArray(i - 1) / 9
		Next
		' After 14 levels (531441 strips at the last level) without convergence, error 9999 is
		' raised.
		Err.Raise(9999)
	End Function

#End Region

#Region " Auxilary Routines "

	'
	' Polynomial extrapolation used by the recursive trapezoidal rule; same as
	' PolynomialInterpolation, but with zero-based work arrays
	'
	Private Function PolynomialInterpolation_TrapezoidalRule1(ByVal start As Integer, ByVal xa() As Double, ByVal ya() As Double, _
														ByVal n As Integer, ByVal x As Double, ByRef dy As Double) As Double

		' Same Neville scheme as PolynomialInterpolation, with c and d shifted to indices 0 to n -
		' 1.
		Dim ns, i, m As Integer
		Dim dif, dift, den, ho, hp, w, y As Double
		Dim c(n - 1), d(n - 1) As Double

		' ns stays 1-based; only the c and d indices are shifted down by one.
		ns = 1
		dif = Math.Abs(x - xa(start + 1 - 1))
		For i = 1 To n
			dift = Math.Abs(x - xa(start + i - 1))
			If dift < dif Then
				ns = i
				dif = dift
			End If
			c(i - 1) = ya(start + i - 1)
			d(i - 1) = ya(start + i - 1)
		Next

		y = ya(ns + start - 1)
		ns = ns - 1
		For m = 1 To n - 1
			For i = 1 To n - m
				ho = xa(start + i - 1) - x
				hp = xa(start + i + m - 1) - x
				w = c(i + 1 - 1) - d(i - 1)
				den = ho - hp
				If den = 0 Then Err.Raise(9999)
				den = w / den
				d(i - 1) = hp * den
				c(i - 1) = ho * den
			Next i
			If 2 * ns < n - m Then
				dy = c(ns + 1 - 1)
			Else
				dy = d(ns - 1)
				ns = ns - 1
			End If
			y = y + dy
		Next m
		Return y
	End Function

#End Region

#End Region

End Module
