''' <summary>
''' Numerics and utility modules (issue 8). One class, so the tests that reseed the shared
''' RandomNumbers.objRandom run one after another. Tolerances are about 4 standard errors.
''' </summary>
Public Class NumericsTests

    ''' <summary>
    ''' Matching upper bounds in both dimensions come first, so a wrong-shaped result fails on size
    ''' before any element is indexed; each element must then agree to 9 decimal places.
    ''' </summary>
    Private Shared Sub AssertMatrix(ByVal expected(,) As Double, ByVal actual(,) As Double)
        Assert.Equal(expected.GetUpperBound(0), actual.GetUpperBound(0))
        Assert.Equal(expected.GetUpperBound(1), actual.GetUpperBound(1))
        For i As Integer = 0 To expected.GetUpperBound(0)
            For j As Integer = 0 To expected.GetUpperBound(1)
                Assert.Equal(expected(i, j), actual(i, j), 9)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Calls f exactly n times in order, so under a fixed seed the draws, and how much of the
    ''' shared random stream they use, are the same on every run.
    ''' </summary>
    Private Shared Function Draws(ByVal n As Integer, ByVal f As Func(Of Double)) As Double()
        Return Enumerable.Range(0, n).Select(Function(i) f()).ToArray()
    End Function

    ''' <summary>
    ''' Sample variance with the n - 1 divisor; a single value gives 0 / 0, which is NaN.
    ''' </summary>
    Private Shared Function Variance(ByVal x() As Double) As Double
        Dim m As Double = x.Average()
        Return x.Sum(Function(v) (v - m) ^ 2) / (x.Length - 1)
    End Function

#Region "Linear_Algebra"

    <Fact>
    Public Sub MatrixAlgebra()
        ' The product checks inv against a: row 0 of a times column 0 of inv is 0·-4.5 + 1·-2 +
        ' 2·1.5 = 1.
        Dim a(,) As Double = {{0, 1, 2}, {1, 0, 3}, {4, -3, 8}}
        Dim inv(,) As Double = {{-4.5, 7, -1.5}, {-2, 4, -1}, {1.5, -2, 0.5}}
        AssertMatrix(inv, MatrixInverse_GaussJordan(a))
        AssertMatrix(inv, MatrixInverse_GaussElimination(a))
        AssertMatrix(New Double(,) {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}, MatrixProduct(a, inv))
        ' a times (1, 2, 3) gives (0 + 2 + 6, 1 + 0 + 9, 4 - 6 + 24) = (8, 10, 22).
        Assert.Equal(New Double() {8, 10, 22}, MatrixProduct(a, New Double() {1, 2, 3}))
        AssertMatrix(New Double(,) {{1, 4}, {2, 5}, {3, 6}}, TransposeMatrix(New Double(,) {{1, 2, 3}, {4, 5, 6}}))
        ' The augmented rows stand for 2x + y = 5 and x + 3y = 10, so x = 1 and y = 3. The solver
        ' works in place, which is why the answers are read back from the last column of eq.
        Dim eq(,) As Double = {{2, 1, 5}, {1, 3, 10}}
        SolveLinearEquations(eq)
        Assert.Equal(1.0, eq(0, 2), 9)
        Assert.Equal(3.0, eq(1, 2), 9)
    End Sub

    <Fact>
    Public Sub GaussEliminationSwapsInARowFromBelowThePivot()
        ' Subtracting row 0 from row 1 leaves {0, 0, 1}, so the second pivot is zero and the
        ' elimination must bring up row 2 before it can go on.
        Dim a(,) As Double = {{1, 1, 0}, {1, 1, 1}, {0, 1, 1}}
        AssertMatrix(New Double(,) {{0, 1, -1}, {1, -1, 1}, {-1, 1, 0}}, MatrixInverse_GaussElimination(a))
    End Sub

#End Region

#Region "NumericalRecipes"

    <Fact>
    Public Sub NumericalMethods()
        Dim dy As Double
        ' A quadratic through three points of y = x² is exact, so 2.5 interpolates to 6.25.
        Assert.Equal(6.25, PolynomialInterpolation(0, {1.0, 2, 3}, {1.0, 4, 9}, 3, 2.5, dy), 9)
        ' If the 99 at index 0 were read, the result would no longer be 6.25, so this variant
        ' takes its points from index 1 onward.
        Assert.Equal(6.25, PolynomialInterpolation1(0, {0.0, 1, 2, 3}, {99.0, 1, 4, 9}, 3, 2.5, dy), 9)
        ' Reseeding makes any random draws inside the simplex runs repeatable.
        RandomNumbers.objRandom = New Random(1)
        ' This bowl has its minimum value of 1 at (1, -2).
        Dim bowl As NumericalRecipes.GenericFunction = Function(x) (x(0) - 1) ^ 2 + 2 * (x(1) + 2) ^ 2 + 1
        ' The simplex has three vertices for two parameters, and after the run row 0 holds the
        ' best vertex.
        Dim p(,) As Double = {{0, 0}, {1, 0}, {0, 1}}
        Assert.True(DownhillSimplex(p, 0.0000000001, 10000, bowl))
        Assert.Equal(1.0, p(0, 0), 3)
        Assert.Equal(-2.0, p(0, 1), 3)
        Dim p2(,) As Double = {{0, 0}, {1, 0}, {0, 1}}
        Assert.True(DownhillSimplex2(p2, 0.0000000001, 10000, bowl))
        Assert.Equal(1.0, p2(0, 0), 3)
        Assert.Equal(-2.0, p2(0, 1), 3)
        ' The minimum of (x - 2)² at 2 lies inside the range from 0 to 5. The empty array means
        ' the function takes no extra parameters.
        Assert.Equal(2.0, GoldenOptimum("MIN", Function(x) (x(0) - 2) ^ 2, New Double() {}, 0, 1, 5, 0.000001), 4)
        Assert.Equal(2.0, IntegrateFunction(0, Math.PI, Function(x) Math.Sin(x(0))), 6)
        ' Index 0 carries the integration variable and the extra parameter 3 arrives as x(1), so
        ' the integral of 3x² from 0 to 1 is 1.
        Assert.Equal(1.0, IntegrateFunction(0, 1, Function(x) x(1) * x(0) ^ 2, New Double() {3}), 6)
    End Sub

    <Fact>
    Public Sub DownhillSimplexMinimisesOneParameter()
        RandomNumbers.objRandom = New Random(1)
        Dim f As NumericalRecipes.GenericFunction = Function(x) (x(0) - 3) ^ 2
        ' One parameter needs two vertices.
        Dim p(,) As Double = {{0}, {1}}
        Assert.True(DownhillSimplex(p, 0.000001, 10000, f))
        Assert.Equal(3.0, p(0, 0), 4)
        Dim p2(,) As Double = {{0}, {1}}
        Assert.True(DownhillSimplex2(p2, 0.000001, 10000, f))
        Assert.Equal(3.0, p2(0, 0), 4)
    End Sub

    <Fact>
    Public Sub DownhillSimplexPerturbsATiedTrialPointSlightly()
        RandomNumbers.objRandom = New Random(1)
        ' The minimum at (-50, 30) is far from the starting vertices, so the simplex has to travel
        ' a long way before it shrinks.
        Dim f As NumericalRecipes.GenericFunction = Function(x) (x(0) + 50) ^ 2 + 2 * (x(1) - 30) ^ 2 + 1
        Dim p(,) As Double = {{0, 0}, {1, 0}, {0, 1}}
        Assert.True(DownhillSimplex(p, 0.000001, 10000, f))
        Assert.Equal(-50.0, p(0, 0), 2)
        Assert.Equal(30.0, p(0, 1), 2)
    End Sub

#End Region

#Region "MathFunctions"

    <Fact>
    Public Sub NumberTests()
        ' Zero counts as not positive.
        Assert.True(PositiveNumber(0.5))
        Assert.False(PositiveNumber(0))
        ' VB's And evaluates both calls, so -7 is checked even if 7 fails. A negative odd number
        ' must also count as odd, although -7 Mod 2 is -1.
        Assert.True(IntegerIsOdd(7) And IntegerIsOdd(-7))
        Assert.False(IntegerIsOdd(4))
        Assert.True(IntegerIsEven(-4))
        Assert.False(IntegerIsEven(3))
    End Sub

#End Region

#Region "RandomNumbers"

    <Fact>
    Public Sub UniformDrawsShufflesAndSubsets()
        RandomNumbers.objRandom = New Random(1)
        ' Both ends, 3 and 5, must occur, and the mean is 4. The variance of {3, 4, 5} is 2/3,
        ' which gives an SE of 0.0105 over 6000 draws, so ±0.04 is about 4 SE.
        Dim ints() As Double = Draws(6000, Function() RandomInteger(3, 5))
        Assert.Equal(3.0, ints.Min())
        Assert.Equal(5.0, ints.Max())
        Assert.InRange(ints.Average(), 3.96, 4.04)
        ' A uniform draw has an SD of 0.289, so the SE of the mean is 0.0037 and ±0.015 is about 4
        ' SE.
        Dim u() As Double = Draws(6000, Function() RandomDouble())
        Assert.InRange(u.Average(), 0.485, 0.515)
        Assert.True(u.Min() >= 0 And u.Max() < 1)
        Assert.True(Draws(100, Function() RandomDouble_NonZero()).Min() > 0)
        ' From 0 to 2 with 1 left out, the draws must skip 1.
        Assert.DoesNotContain(1.0, Draws(100, Function() NewRandomInteger(0, 2, 1)))
        Assert.InRange(Draws(6000, Function() Random01()).Average(), 0.475, 0.525)
        ' Sorted, the result must be exactly 0 to 4, so it is a permutation with no repeats or
        ' gaps.
        Assert.Equal({0, 1, 2, 3, 4}, RandomizedIntegers(5).OrderBy(Function(i) i))
        Dim d() As Double = {1.5, 2.5, 3.5}
        RandomizeArray(d)
        Assert.Equal({1.5, 2.5, 3.5}, d.OrderBy(Function(x) x))
        ' Four distinct values, each in 10 to 15 with both ends included.
        Dim subset() As Integer = RandomIntegers(4, 10, 15)
        Assert.Equal(4, subset.Distinct().Count())
        Assert.All(subset, Sub(i) Assert.InRange(i, 10, 15))
    End Sub

    <Fact>
    Public Sub RandomizeArrayGivesEveryOrderEquallyOften()
        RandomNumbers.objRandom = New Random(1)
        Const n As Integer = 30000
        ' Each call shuffles a fresh array, so one run cannot affect the next.
        Dim shuffled As Func(Of String) = Function()
                                              Dim d() As Double = {0, 1, 2}
                                              RandomizeArray(d)
                                              Return String.Join("", d)
                                          End Function
        ' One order has probability 1/6, with a standard error of 0.0022 over n runs.
        For Each draw As Func(Of String) In {Function() String.Join("", RandomizedIntegers(3)), shuffled}
            ' The draw string is the group key. Six groups means each of the 3! orders turned up
            ' at least once.
            Dim orders = Enumerable.Range(0, n).GroupBy(Function(k) draw()).ToList()
            Assert.Equal(6, orders.Count)
            Assert.All(orders, Sub(g) Assert.InRange(g.Count() / n, 1 / 6 - 0.009, 1 / 6 + 0.009))
        Next
    End Sub

    <Fact>
    Public Sub ContinuousDistributions()
        RandomNumbers.objRandom = New Random(1)
        Const n As Integer = 20000
        ' The second argument acts as the SD: a variance of 4 and a mean SE of 2 / √20000 = 0.014,
        ' so ±0.057 is 4 SE. The variance SE is 4·√(2/n) = 0.04, giving ±0.16.
        Dim x() As Double = Draws(n, Function() RandomNumberNormal(5, 2))
        Assert.InRange(x.Average(), 5 - 0.057, 5 + 0.057)
        Assert.InRange(Variance(x), 4 - 0.16, 4 + 0.16)
        Dim x1(n - 1), x2(n - 1) As Double
        For i As Integer = 0 To n - 1
            ' The asserted moments fit mean 2 and SD 3 for x2, and a covariance of 0.5 × 1 × 3 =
            ' 1.5.
            RandomNumbersBivariateNormal(x1(i), x2(i), 1, 2, 1, 3, 0.5)
        Next
        Assert.InRange(x2.Average(), 2 - 0.085, 2 + 0.085)
        Assert.InRange(Variance(x2), 9 - 0.36, 9 + 0.36)
        Dim m1 As Double = x1.Average(), m2 As Double = x2.Average()
        Dim cov As Double = Enumerable.Range(0, n).Sum(Function(i) (x1(i) - m1) * (x2(i) - m2)) / (n - 1)
        Assert.InRange(cov, 1.5 - 0.1, 1.5 + 0.1)
        ' Gamma(a) has mean a and variance a; the shapes take each branch of the generator.
        For Each a As Double In {0.5, 1, 3, 7.5}
            ' For a = 0.5 the band is 4·√(0.5 / 20000) = ±0.02.
            Assert.InRange(Draws(n, Function() RandomNumbersGamma(a)).Average(), a - 4 * Math.Sqrt(a / n), a + 4 * Math.Sqrt(a / n))
        Next
        ' Beta(2, 3) has mean 2/5 = 0.4 and variance 6 / (25 × 6) = 0.04.
        Dim b() As Double = Draws(n, Function() RandomNumbersBeta(2, 3))
        Assert.InRange(b.Average(), 0.4 - 0.0057, 0.4 + 0.0057)
        Assert.InRange(Variance(b), 0.04 - 0.0014, 0.04 + 0.0014)
        Assert.InRange(Draws(n, Function() RandomNumberLogisticNormal(0.5, 0, 1, 0)).Average(), 0.5 - 0.006, 0.5 + 0.006)
        ' With a spread of 0 the draw is fixed: logit(0.2) = ln(0.25) = -ln 4, adding ln 4 gives
        ' 0, and the inverse logit of 0 is 0.5.
        Assert.Equal(0.5, RandomNumberLogisticNormal(0.2, Math.Log(4), 0, 1), 9)
    End Sub

    <Fact>
    Public Sub Proportions()
        RandomNumbers.objRandom = New Random(1)
        Const n As Integer = 5000
        ' A flat Dirichlet of 3 has component variance 1/18, so the mean has SE 0.0033.
        For Each draw As Func(Of Double()) In {Function() BrokenStickNumbers(3), Function() DirichletUniform(3)}
            Dim r = Enumerable.Range(0, n).Select(Function(i) draw()).ToList()
            ' Each draw must be a set of proportions that sums to 1.
            Assert.All(r, Sub(y) Assert.Equal(1.0, y.Sum(), 9))
            For j As Integer = 0 To 2
                Assert.InRange(r.Average(Function(y) y(j)), 1 / 3 - 0.014, 1 / 3 + 0.014)
            Next
        Next
        ' Dirichlet(1, 2, 3) has means α / Σα, which are 1/6, 2/6 and 3/6.
        Dim d = Enumerable.Range(0, n).Select(Function(i) RandomNumbersDirichlet(New Double() {1, 2, 3})).ToList()
        Assert.All(d, Sub(y) Assert.Equal(1.0, y.Sum(), 9))
        For j As Integer = 0 To 2
            Assert.InRange(d.Average(Function(y) y(j)), (j + 1) / 6 - 0.011, (j + 1) / 6 + 0.011)
        Next
    End Sub

    <Fact>
    Public Sub DirichletUniformReturnsKProportions()
        RandomNumbers.objRandom = New Random(1)
        Dim y() As Double = DirichletUniform(3)
        Assert.Equal(3, y.Length)
        Assert.Equal(1.0, y.Sum(), 9)
        Assert.All(y, Sub(v) Assert.InRange(v, 0.0, 1.0))
    End Sub

    <Fact>
    Public Sub DiscreteDraws()
        RandomNumbers.objRandom = New Random(1)
        Const n As Integer = 10000
        ' Share of index k over n draws; a share near 0.25 has SE 0.0043.
        Dim share = Function(x() As Double, k As Integer) x.Count(Function(v) v = k) / n
        ' The result is an index chosen with the given probabilities, so index 1, with probability
        ' 0, must never appear.
        Dim f() As Double = Draws(n, Function() RandomNumberDistribution(New Double() {0.25, 0, 0.75}))
        Assert.InRange(share(f, 0), 0.233, 0.267)
        Assert.Equal(0.0, share(f, 1))
        ' The Integer overload takes counts, so 1 : 3 matches the 0.25 / 0.75 split above.
        Dim c() As Double = Draws(n, Function() RandomNumberDistribution(New Integer() {1, 0, 3}))
        Assert.InRange(share(c, 0), 0.233, 0.267)
        Assert.Equal(0.0, share(c, 1))
        Dim table(1, 1) As Integer
        For k As Integer = 1 To n
            Dim i, j As Integer
            ' Each cell is picked with its own weight, and i and j come back by reference.
            SelectRandomNumberFromTable(i, j, New Double(,) {{0.1, 0.2}, {0.3, 0.4}})
            table(i, j) += 1
        Next
        ' For p = 0.1 the SE is √(0.09) / 100 = 0.003, so ±0.012 is 4 SE. For 0.4 the SE is
        ' 0.0049, which gives ±0.02.
        Assert.InRange(table(0, 0) / n, 0.088, 0.112)
        Assert.InRange(table(1, 1) / n, 0.38, 0.42)
        ' The counts must add up to exactly n.
        Dim counts() As Integer = RandomNumbersMultinomialCounts(New Double() {0.25, 0.75}, n)
        Assert.Equal(n, counts.Sum())
        Assert.InRange(counts(0) / n, 0.233, 0.267)
        ' A Poisson has mean = variance = 2.5, and the mean SE is √(2.5 / 10000) = 0.016.
        Dim pois() As Double = Draws(n, Function() RandomNumberPoisson(2.5))
        Assert.InRange(pois.Average(), 2.5 - 0.064, 2.5 + 0.064)
        Assert.InRange(Variance(pois), 2.5 - 0.16, 2.5 + 0.16)
        ' The chance of True should be P(Poisson(1) = 0) = e⁻¹ ≈ 0.368. Its SE is 0.0048, so ±0.02
        ' is about 4 SE.
        Assert.InRange(Draws(n, Function() If(PoissonZero(1), 1, 0)).Average(), Math.Exp(-1) - 0.02, Math.Exp(-1) + 0.02)
    End Sub

    <Fact>
    Public Sub RandomNumberDistributionPicksCountsInProportion()
        RandomNumbers.objRandom = New Random(1)
        Const n As Integer = 10000
        ' A share of 0.4 has SE 0.0049 over n draws.
        Assert.InRange(Enumerable.Range(0, n).Count(Function(i) RandomNumberDistribution(New Integer() {2, 3}) = 0) / n, 0.38, 0.42)
        ' A count of zero means that index is never picked.
        Assert.DoesNotContain(0, Enumerable.Range(0, 1000).Select(Function(i) RandomNumberDistribution(New Integer() {0, 1})))
    End Sub

#End Region

#Region "Sorting"

    <Fact>
    Public Sub SortingAndCombinations()
        Dim items() As Integer = {10, 20, 30, 40}
        Dim keys() As Integer = {3, 1, 4, 2}
        ' Keys are sorted ascending and items are moved along with them: key 1 carries 20, key 2
        ' carries 40, and so on.
        ParallelBubbleSort(items, keys)
        Assert.Equal({20, 40, 10, 30}, items)
        Assert.Equal({1, 2, 3, 4}, keys)
        ' With False the indices come out in ascending order of value: 1 at index 1, 1.5 at 3, 2
        ' at 6, 3.5 at 0, 4 at 2, 5 at 4, 9 at 5.
        Assert.Equal({1, 3, 6, 0, 2, 4, 5}, HeapSortIndex(New Double() {3.5, 1, 4, 1.5, 5, 9, 2}, False))
        ' -1 in the first slot marks the start, so the first call gives 012. The walk then runs
        ' through all ten 3-of-5 sets in lexicographic order.
        Dim c() As Integer = {-1, 0, 0}
        Dim walk As New List(Of String)
        Do
            NextCombination(c, 5, 3)
            walk.Add(String.Join("", c))
        Loop Until c(0) = -1
        Assert.Equal({"012", "013", "014", "023", "024", "034", "123", "124", "134", "234", "-1-1-1"}, walk)
        ' After the last combination the mask goes back to all zero, its starting state.
        Dim mask() As Integer = {0, 0, 1, 1}
        NextCombination_List(mask, 2)
        Assert.Equal({0, 0, 0, 0}, mask)
    End Sub

#End Region

#Region "Strings"

    <Fact>
    Public Sub TokenisingTrimmingAndFinding()
        Dim s As String = "  ab, cd ,ef "
        Dim token As String = Nothing
        ' The string is passed by reference and used up. Leading separators are skipped, "ab" is
        ' taken up to the comma, and what is left comes back trimmed, though the space inside "cd
        ' ,ef" is kept.
        Strings_GetNextString(s, token, "COMMA", "SPACE")
        Assert.Equal("ab", token)
        Assert.Equal("cd ,ef", s)
        Dim line As String = "a1 b2" & vbTab & "c3  d4"
        ' Runs of separators such as the double space do not produce empty entries.
        Assert.Equal({"a1", "b2", "c3", "d4"}, Strings_SplitStringIntoArray(line, " "c, CChar(vbTab)))
        ' index carries the read position from one call to the next, so the second call resumes
        ' after "ab".
        Dim index As Integer = 0
        Assert.Equal("ab", Strings_ReadNextString("  ab cd ", index, " "))
        Assert.Equal("cd", Strings_ReadNextString("  ab cd ", index, " "))
        ' Only leading and trailing spaces and tabs are removed; the inner space stays.
        Assert.Equal("ab c", Strings_StringWithoutJunk(vbTab & " ab c  ", "SPACE", "TAB"))
        ' With True the key matches regardless of case, and the text after it keeps its original
        ' case.
        Assert.Equal("Value", Strings_StringAfterString("Key=Value", "key=", True))
        ' Spaces after the key are skipped, and the result stops at the next space.
        Assert.Equal("value", Strings_FirstStringAfterString("Name:  value next", "Name:", False, "SPACE"))
        Assert.Equal("abc", Strings_StringBeforeString("abc=def", "=", False))
        Assert.Equal("ab", Strings_StringBetween("x[ab]y", "[", "]"))
        ' Multi-character delimiters work as well.
        Assert.Equal("v", Strings_StringBetween("key=""v"" end", "=""", """"))
        Assert.True(Strings_StringContainsString("hello", "ll"))
    End Sub

#End Region

#Region "ArrayProcedures"

    <Fact>
    Public Sub ArrayHelpersAndKeyLines()
        ' Names are padded to the longest name (2 characters) and values are written to 2
        ' decimals, so 0.12345 becomes 0.12. The header line begins with a blank name of that
        ' width.
        Assert.Equal("  " & vbTab & "A " & vbTab & "BB" & vbCrLf &
                     "A " & vbTab & "1.00" & vbTab & "0.12" & vbCrLf &
                     "BB" & vbTab & "0.50" & vbTab & "2.00",
                     MatrixToString(New Double(,) {{1, 0.12345}, {0.5, 2}}, New String() {"A", "BB"}, 2))
        Dim s() As String = {"a", "b", "c", "d"}
        ' The array is shrunk by reference.
        RemoveStringFromArray(s, 1)
        Assert.Equal({"a", "c", "d"}, s)
        ' Distinct values are kept in the order they first appear.
        Assert.Equal({3, 1, 2}, IntegersInArray(New Integer() {3, 1, 3, 2, 1}))
        ' Every element of the 2-D array is summed.
        Assert.Equal(10.0, Arrays_Sum(New Double(,) {{1, 2}, {3, 4}}))
        Assert.Equal(7, MaxArray(New Integer() {1, 7, 3}))
        Dim filled(2) As Integer
        FillArray(filled, 7)
        Assert.Equal({7, 7, 7}, filled)
        Dim lines() As String = {"A=1", " B=2", "C=3"}
        ' The leading space in " B=2" does not stop the match.
        Assert.Equal(1, Arrays_IndexOfStringBeginningWithString(lines, "B="))
        Assert.Equal("C=3", Arrays_StringFromArrayBeginningWith(lines, "C="))
        ' A missing key gives the string "-1" rather than Nothing.
        Assert.Equal("-1", Arrays_StringFromArrayBeginningWith(lines, "Z="))
    End Sub

    <Fact>
    Public Sub KeyOnTheFirstLineIsFound()
        ' The first element, index 0, is searched as well.
        Assert.Equal("ID=run1", Arrays_StringFromArrayBeginningWith(New String() {"ID=run1", "X"}, "ID="))
    End Sub

    <Fact>
    Public Sub PaddedKeyMatches()
        ' The spaces around the key do not stop "Pop 1" from matching.
        Assert.Equal(1, Arrays_IndexOfStringBeginningWithString(New String() {"X", "Pop 1"}, " Pop "))
    End Sub

#End Region

#Region "FileProcedures"

    <Fact>
    Public Sub TextFiles()
        Dim path As String = TempFile("old")
        ' Making the text file empties the existing "old" content.
        Files_MakeTextFile(path)
        Assert.Equal(0L, New FileInfo(path).Length)
        Assert.True(Files_WriteToFile(path, "  a  " & vbCrLf & vbCrLf & vbTab & "b" & vbCrLf))
        ' The second write appends after the first rather than replacing it.
        Assert.True(Files_WriteToFile(path, "c"))
        Dim text As String = Nothing
        Assert.True(Files_GetTextOfFile(path, text))
        Assert.Equal("  a  " & vbCrLf & vbCrLf & vbTab & "b" & vbCrLf & "c", text)
        Dim lines() As String = Nothing
        Assert.True(Files_ReadArrayFromFilePath(path, lines))
        ' Lines come back trimmed, inner blank lines are kept, and the final line break adds no
        ' empty entry.
        Assert.Equal({"a", "", "b", "c"}, lines)
        Files_RemoveBlankLinesFromArray(lines)
        Assert.Equal({"a", "b", "c"}, lines)
    End Sub

#End Region

End Class
