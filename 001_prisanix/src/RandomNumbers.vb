Public Module RandomNumbers
    ''' <summary>
    ''' One generator is shared by every function here. Taking Ticks Mod Integer.MaxValue keeps the
    ''' seed inside Integer range.
    ''' </summary>
    Public objRandom As New System.Random(CType(DateTime.Now.Ticks Mod Integer.MaxValue, Integer))

    ''' <summary>
    ''' max is inclusive, because Next excludes its upper bound. max = Integer.MaxValue overflows
    ''' the + 1.
    ''' </summary>
    Function RandomInteger(ByVal min As Integer, ByVal max As Integer) As Integer
        Return objRandom.Next(min, max + 1)
    End Function

    Function RandomDouble() As Double
        Return objRandom.NextDouble
    End Function

    ''' <summary>
    ''' NextDouble can return 0, and rejecting it keeps logarithms of the result finite.
    ''' </summary>
    Function RandomDouble_NonZero() As Double
        'Produce a random double greater than 0.
        Dim rd As Double = 0
        Do While rd <= 0
            rd = objRandom.NextDouble
        Loop
        Return rd
    End Function


    ''' <summary>
    ''' Redraws until the value differs from current. If min = max = current, it never returns.
    ''' </summary>
    Function NewRandomInteger(ByVal min As Integer, ByVal max As Integer, ByVal current As Integer) As Integer
        Dim r As Integer
        Do
            r = RandomInteger(min, max)
        Loop While r = current
        Return r
    End Function

    ''' <summary>
    ''' n = 0 returns an empty array. Each value appears at most once.
    ''' </summary>
    Function RandomIntegers(ByVal n As Integer, ByVal min As Integer, ByVal max As Integer) As Integer()
        'Given min and max integers, produces a list of numbers n long ranging between min and max,
        'in random order.  Duplicate numbers will never appear; therefore, n can be no larger than max-min+1.

        Dim r(n - 1) As Integer
        Dim r2(max - min) As Integer
        If n > max - min + 1 Then Err.Raise(9999, , "RandomIntegers")
        For i = min To max
            r2(i - min) = i
        Next
        RandomizeArray(r2)
        For i = 0 To n - 1
            r(i) = r2(i)
        Next
        Return r
    End Function

    Sub RandomizeArray(ByRef integers() As Integer)
        Dim i, r As Integer
        Dim max As Integer = UBound(integers)
        For i = 0 To max
            r = RandomInteger(i, max)
            SwapIntegers(integers(i), integers(r))
        Next i
    End Sub

    Sub RandomizeArray(ByRef doubles() As Double)
        Dim i, r As Integer
        Dim max As Integer = UBound(doubles)
        For i = 0 To max
            r = RandomInteger(i, max)
            SwapDoubles(doubles(i), doubles(r))
        Next i
    End Sub

    ''' <summary>
    ''' The sorted uniform cut points split [0,1] into n gaps. For example, n = 3 with cuts 0.2 and
    ''' 0.7 gives 0.2, 0.5, 0.3.
    ''' </summary>
    Function BrokenStickNumbers(ByVal n As Integer) As Double()
        'This function returns an n size array of random numbers that sum to 1.
        'A slight modification of the Dirichlet algorithm.
        Dim k As Integer

        If n < 1 Then Err.Raise(9999)
        Dim r(n - 1) As Double
        If n = 1 Then
            r(0) = 1
            Return r
        End If

        Dim x(n - 2) As Double
        For k = 0 To n - 2
            x(k) = RandomDouble()
        Next
        Array.Sort(x)
        r(0) = x(0)
        For k = 1 To n - 2
            r(k) = x(k) - x(k - 1)
        Next
        r(n - 1) = 1 - x(n - 2)
        Dim s As Double

        For k = 0 To n - 1
            s += r(k)
        Next
        ' By construction the sum is 1 up to rounding, so only a larger drift raises.
        If Math.Abs(s - 1) > 0.00001 Then Err.Raise(9999)
        Return r
    End Function

    ''' <summary>
    ''' x1 has mean u1 and SD s1, x2 has mean u2 and SD s2, and their correlation is rho. rho
    ''' outside [-1, 1] makes the square root NaN.
    ''' </summary>
    Sub RandomNumbersBivariateNormal(ByRef x1 As Double, ByRef x2 As Double, ByVal u1 As Double, ByVal u2 As Double, ByVal s1 As Double, ByVal s2 As Double, ByVal rho As Double)
        'Uses the Box-Muller method.  As presented in Isaaac(1992), Quantitative Genetics.
        Dim w, v As Double

        w = RandomNumberNormal(0, 1)
        v = RandomNumberNormal(0, 1)
        'x1 and x2 follow a bivariate normal distribution, with means u1 and u2.
        x1 = w * s1 + u1
        x2 = rho * w + v * Math.Sqrt(1 - rho ^ 2)
        x2 = x2 * s2 + u2
    End Sub

    Function RandomNumbersBeta(ByVal p As Double, ByVal q As Double) As Double
        'Produces a random number according to a Beta distribution.
        'Direct presentation of algorithm from Press (1992), pg. 291.
        If p = 0 Then Return 0
        If q = 0 Then Return 0

        Dim rr, p1, gg, m, ww, xx, uu, vv As Double

        ' p1 ^ xx is therefore exp(xx).
        p1 = Math.E
        'we need:
        rr = p + q
        If Minimum(p, q) <= 1 Then
            gg = Maximum(1 / p, 1 / q)
        Else
            gg = Math.Sqrt((rr - 2) / (2 * p * q - rr))
        End If
        m = p + 1 / gg
        ' Candidates are redrawn until the test passes. The returned ww / (q + ww) lies in (0, 1).
        Do
            uu = RandomDouble()
            vv = RandomDouble()
            xx = gg * Math.Log(uu / (1 - uu))
            ww = p * p1 ^ xx
            If rr * Math.Log(rr / (q + ww)) + m * xx - 1.3862944 < Math.Log(uu ^ 2 * vv) Then GoTo 10
            Return ww / (q + ww)
10:     Loop
    End Function

    Function DirichletUniform(ByVal k As Integer) As Double()
        'Produces a Dirichlet distribution with random numbers having "uniform" distribution

        Dim i As Integer
        Dim x(k) As Double
        Dim y(k - 1) As Double
        Dim t As Double

        For i = 0 To k - 1
            ' -Log of a uniform is an exponential deviate, and normalising k of them gives a flat
            ' Dirichlet.
            x(i) = -Math.Log(RandomDouble())
            t = t + x(i)
        Next i
        For i = 0 To k - 2
            y(i) = x(i) / t
        Next i
        y(k - 1) = 1
        For i = 0 To k - 2
            y(k - 1) = y(k - 1) - y(i)
        Next i
        Return y
    End Function

    Function RandomNumbersGamma(ByVal a As Double) As Double
        'Produces random number(s) according to a Gamma distribution.
        'Direct presentation of algorithm from Press (1992), pg. 274-5.

        Dim am, s, ss, v1, v2, x, y, z, bb As Double
        Dim j As Integer
        Dim ok As Boolean

        ' Unit-scale Gamma with shape a. Candidates with x + y above 1 are redrawn, and the
        ' accepted ratio is then scaled by an exponential deviate.
        If a < 1 Then   'this is the case where alpha > 0 and <1.
            Do
                'rejection method/
                v1 = RandomDouble()
                v2 = RandomDouble()
                x = v1 ^ (1 / a)
                y = v2 ^ (1 / (1 - a))
            Loop Until (x + y <= 1)
            s = -Math.Log(RandomDouble())
            Return s * x / (x + y)

        ElseIf a = 1 Then   'this is the case where alpha = 1
            RandomNumbersGamma = -Math.Log(RandomDouble())
            ' Called when alpha is an integer smaller than 6.
            'Return the sum of a exponential random deviates.
        ElseIf a = Int(a) AndAlso a < 6 Then
            x = 1
            For j = 1 To CInt(a)
                x = x * RandomDouble()
            Next j
            Return -Math.Log(x)
        Else
            ' Covers non-integer shapes above 1 and integer shapes of 6 or more.
            am = a - 1 'this is the case where alpha > 1. This is translated from
            'C code off page 291. 
            ss = 3 * a - 0.75
            Do
                v1 = RandomDouble()
                v2 = RandomDouble()
                bb = v1 * (1 - v1)
                y = Math.Sqrt(ss / bb) * (v1 - 0.5)
                x = am + y
                ' ok is False on entering every pass, since the loop exits only once it is True,
                ' so a negative x just loops again.
                If x >= 0 Then             'this the first step in the rejection
                    '(decide whether to accept candidate).
                    z = 64 * bb ^ 3 * v2 ^ 2
                    ' The cheap bound is tried first, and the logarithmic test runs only when it
                    ' fails.
                    ok = (z <= (1 - (2 * y ^ 2) / x))
                    If Not (ok) Then ok = (Math.Log(z) <= 2 * (am * Math.Log(x / am) - y))
                End If
            Loop Until ok
            Return x
        End If
    End Function

    ''' <summary>
    ''' A single parameter returns 1 without drawing. An empty array returns an empty array.
    ''' </summary>
    Function RandomNumbersDirichlet(ByVal a As Double()) As Double()
        'Produces a set of random number(s) according to a Dirichlet distribution.
        'Based on Press (1992), pg. 292. Called with array of length n of the parameters
        'a1, a2 ... an, random numbers x1, x2 ... xn are scattered about, until they sum
        'to 1. Each RN will fall in the range (0, 1). 
        Dim j As Integer
        Dim n As Integer = a.Length
        Dim sm As Double
        Dim ran(n - 1), Dirich(n - 1) As Double

        If n = 1 Then
            Dirich(0) = 1
            Return Dirich
        End If
        For j = 0 To n - 1
            ran(j) = RandomNumbersGamma(a(j))
            sm += ran(j)
        Next j
        For j = 0 To n - 1
            Dirich(j) = ran(j) / sm
        Next
        Return Dirich

    End Function

    ''' <summary>
    ''' probs should sum to 1, since RandomNumberDistribution raises when a draw passes the
    ''' cumulative total.
    ''' </summary>
    Function RandomNumbersMultinomialCounts(ByRef probs() As Double, ByVal n As Integer) As Integer()
        'Simulates a multinomial event n times, for probabilities given by probs().

        Dim k As Integer = probs.Length
        Dim j, i As Integer
        Dim counts(k - 1) As Integer

        For i = 1 To n
            j = RandomNumberDistribution(probs)
            counts(j) = counts(j) + 1
        Next
        Return counts
    End Function

    ''' <summary>
    ''' The probability of no event is e^-u. Capping u at 700 keeps Math.E ^ u finite as a Double.
    ''' For example, u = 1 returns True with probability about 0.368.
    ''' </summary>
    Function PoissonZero(ByVal u As Double) As Boolean
        'Probabilistically decide whether a Poisson event occurred 0 times.
        Dim r As Double

        If u > 700 Then u = 700
        If u <= 0 Then Err.Raise(9999, , "Program is trying to determine whether a Poisson Event with a mean of " & u & "occurred.")

        r = RandomDouble()
        If r < 1 / Math.E ^ u Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Uniforms are multiplied until the product drops below e^-u, and the count less one is
    ''' Poisson. For example, u = 2 stops below about 0.135.
    ''' </summary>
    Function RandomNumberPoisson(ByVal u As Double) As Integer
        Dim pf As Double
        Dim n As Integer

        Dim test As Double = Math.Exp(-u)
        pf = 1
        Do
            n += 1
            pf *= RandomDouble()
        Loop While pf >= test
        Return n - 1
    End Function


    Function Random01() As Integer
        'Toss a fair coin.
        If RandomDouble() < 1 / 2 Then Return 0
        Return 1
    End Function


    ''' <summary>
    ''' Returns the first index whose running total exceeds r in [0, 1). Zero-frequency entries are
    ''' never chosen, and a total at or below r raises.
    ''' </summary>
    Function RandomNumberDistribution(ByVal f() As Double) As Integer
        'Where f contains the frequencies of n different alleles
        Dim i As Integer
        Dim n As Integer = f.Length
        Dim pf As Double
        Dim r As Double

        r = RandomDouble()
        pf = 0
        For i = 0 To n - 1
            pf = pf + f(i)
            If pf > r Then Return i
        Next i
        Err.Raise(9999)
    End Function

    Function RandomNumberDistribution(ByVal f() As Integer) As Integer

        Dim iMax As Integer = Arrays_Sum(f)
        'Where f contains the frequencies of n different alleles
        Dim i As Integer
        Dim n As Integer = f.Length
        Dim pf As Double
        Dim r As Double

        r = RandomInteger(1, iMax)
        pf = 0
        For i = 0 To n - 1
            pf += f(i)
            If pf >= r Then Return i
        Next i
        Err.Raise(9999)
    End Function

    ''' <summary>
    ''' Cells are scanned row by row, and the chosen cell is left in i and j. The table should sum
    ''' to 1.
    ''' </summary>
    Sub SelectRandomNumberFromTable(ByRef i As Integer, ByRef j As Integer, ByVal f(,) As Double)
        'Given a Table of probabilities f, select entries at random with 
        'probability corresponding to their entry in Table f.
        Dim pf As Double
        Dim r As Double
        Dim max1, max2 As Integer

        max1 = UBound(f, 1)
        max2 = UBound(f, 2)

        r = RandomDouble()
        For i = 0 To max1
            For j = 0 To max2
                pf = pf + f(i, j)
                If pf > r Then Exit Sub
            Next j
        Next i
        Err.Raise(9999)
    End Sub

    Function RandomNumberLogisticNormal(ByVal Intercept As Double, ByVal Slope As Double, ByVal StDev As Double, ByVal x As Double) As Double
        'Generates one datum of a random number, given parameters.
        Dim Rand As Double = RandomNumberNormal(0, StDev)
        ' Intercept is a probability in (0, 1), converted to log-odds, with normal noise added on
        ' the logit scale. For example, Intercept 0.5 with Slope and noise 0 gives 0.5.
        Dim P As Double = Math.Exp(Math.Log(Intercept / (1 - Intercept)) + Slope * x + Rand)
        Return P / (1 + P)
    End Function


    Function RandomNumberNormal(Optional ByVal mean As Double = 0, Optional ByVal StDev As Double = 1) As Double
        'This function returns a random number selected from a normal distribution with the given mean and stdev.
        'Based on the Box-Muller method.
        Dim X As Double
        Dim Y As Double
        Dim S As Double
        Dim Z As Double

        ' A zero StDev returns mean without consuming random numbers.
        If StDev = 0 Then Return mean

        ' Points outside the unit circle are rejected. Only one of the pair of normal deviates is
        ' used.
        Do
            X = (2 * RandomDouble() - 1)
            Y = (2 * RandomDouble() - 1)
            S = X ^ 2 + Y ^ 2
        Loop Until S <= 1

        Z = X * Math.Sqrt((-2 * Math.Log(S)) / S)

        Return Z * StDev + mean

    End Function

    ''' <summary>
    ''' Returns a random ordering of 0 to n - 1. n = 0 gives an empty array.
    ''' </summary>
    Function RandomizedIntegers(ByVal n As Integer) As Integer()
        Dim rs(n - 1) As Integer
        For i = 0 To n - 1
            rs(i) = i
        Next
        RandomizeArray(rs)
        Return rs
    End Function

End Module
