''' <summary>
''' Extends the genotype sample with a model in which an allele can go undetected (a null) and a
''' whole genotype can be blank with probability beta. For loci flagged in NullPresent,
''' EstimateNullAlleleFrequencies_EM repeats the per-locus EM from random starts and scores each end
''' point with LogLikelihoodAlleleFrequencies. It keeps the best visible frequencies, null frequency
''' and beta; other loci copy AlleleFrequencies unchanged. DrawRandomAllele and
''' AlleleFrequenciesWithNullToString read the adjusted frequencies, so the estimation must run
''' first. The simulation method builds test data the other way round: it simulates an extra allele,
''' records the true values, then hides that allele and some genotypes.
''' </summary>
Public Class GenotypesInSample_WithNulls
    Inherits CGenotypesInSample

    Private mNullPresent() As Boolean
    Public AlleleFrequenciesNullAdjusted(,) As Double
    Public NullFrequency() As Double
    ''' <summary>
    ''' NullFrequencyParametric and BetaParametric are set only by the simulation method, before the
    ''' null allele is hidden; BetaEstimated is set by the EM estimate.
    ''' </summary>
    Public NullFrequencyParametric() As Double
    Public BetaEstimated() As Double
    Public BetaParametric() As Double

    Public Property NullPresent() As Boolean()
        Get
            ' The array is allocated all False on first read, sized by NLoci at that moment. It is
            ' kept afterwards even if NLoci changes, unless the setter replaces it.
            If mNullPresent Is Nothing Then
                ReDim mNullPresent(NLoci - 1)
            End If

            Return mNullPresent
        End Get
        Set(ByVal Value As Boolean())
            mNullPresent = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first allele whose running total of adjusted frequencies reaches a uniform draw,
    ''' or -1 when the visible frequencies sum to less than the draw. With frequencies 0.5 and 0.3,
    ''' a draw of 0.9 passes both (total 0.8) and yields -1.
    ''' </summary>
    Function DrawRandomAllele(ByVal locus As Integer) As Integer
        Dim RandomNum As Double = RandomDouble()
        Dim Cumulative As Double = 0
        Dim Allele As Integer
        Dim alleleFound As Double = 0
        For Allele = 0 To NAlleles(locus) - 1
            Cumulative += AlleleFrequenciesNullAdjusted(locus, Allele)
            If Cumulative >= RandomNum Then
                alleleFound = -1
                Exit For
            End If
        Next Allele
        ' The flag stays 0 only when no allele matched, in which case Allele has run past the last
        ' index and is replaced by -1.
        If alleleFound = 0 Then Allele = -1
        Return Allele
    End Function

    ''' <summary>
    ''' Returns the NullFrequency array itself, with 0 for loci that have no null.
    ''' </summary>
    Public Function EstimateNullAlleleFrequencies_EM() As Double()
        Dim j, k, index As Integer
        Dim nmm As Integer
        Dim betaBest As Double = 0
        Dim d As Double
        Dim dn As Double
        Dim nRuns As Integer = 100
        Dim Counts(,) As Integer

        ReDim AlleleFrequenciesNullAdjusted(NLoci - 1, MaxNAlleles - 1)
        ReDim NullFrequency(NLoci - 1)
        ReDim BetaEstimated(NLoci - 1)
        For j = 0 To NLoci - 1
            If NullPresent(j) = False Then
                For index = 0 To NAlleles(j) - 1
                    AlleleFrequenciesNullAdjusted(j, index) = AlleleFrequencies(j, index)
                Next index
                NullFrequency(j) = 0
            End If
            If NullPresent(j) = True Then
                Dim allele As Integer
                Dim pp As Double
                Dim beta, pnBest As Double
                allele = NAlleles(j)
                Dim Frequencies(allele - 1) As Double
                Dim FrequenciesAll(allele - 1) As Double
                ' Both EM and the likelihood read Counts only on and above the diagonal, at (i, k)
                ' with i <= k.
                ReDim Counts(allele - 1, allele - 1)
                For index = 0 To allele - 1
                    For k = 0 To allele - 1
                        Counts(index, k) = GenotypeCounts(j, index, k)
                    Next k
                Next index
                ' nmm starts at the number of individuals and loses every counted genotype,
                ' leaving the blank ones: null homozygotes and missing genotypes, which the model
                ' cannot tell apart. With 50 individuals and 46 counted genotypes, nmm is 4.
                nmm = NInds
                For index = 0 To allele - 1
                    For k = index To allele - 1
                        nmm -= Counts(index, k)
                    Next k
                Next index
                ' d and pnBest are sentinels. A run replaces them only if its log-likelihood beats
                ' the best so far, and a run whose log-likelihood is exactly 0 is never taken.
                d = -999999
                pnBest = -1
                For jj As Integer = 0 To nRuns - 1
                    ' Frequencies is passed ByRef and ReDim'd inside, so each run gets a fresh
                    ' array of the same length; the best run's values are copied element by
                    ' element into FrequenciesAll.
                    EstimateNullAlleleFrequencyForLocus_EM(Counts, nmm, Frequencies, pp, beta)
                    dn = CDbl(LogLikelihoodAlleleFrequencies(Counts, nmm, Frequencies, pp, beta))
                    If dn <> 0 Then
                        If dn > d Then
                            d = dn
                            pnBest = pp
                            betaBest = beta
                            For k = 0 To allele - 1
                                FrequenciesAll(k) = Frequencies(k)
                            Next k
                        End If
                    End If
                Next jj
                For k = 0 To NAlleles(j) - 1
                    AlleleFrequenciesNullAdjusted(j, k) = FrequenciesAll(k)
                Next k
                NullFrequency(j) = pnBest
                ' If pnBest is still -1, no run was accepted, and error 9999 is raised.
                If NullFrequency(j) = -1 Then Err.Raise(9999)
                BetaEstimated(j) = betaBest
            End If
        Next j

        Return NullFrequency
    End Function

    ''' <summary>
    ''' Lists each locus, with a NULL line first when the locus has a null, then each allele with
    ''' its adjusted frequency to four decimals, or a dash when it is exactly 0. result starts as
    ''' Nothing, which concatenation treats as empty, so with no loci the function returns Nothing.
    ''' </summary>
    Public Function AlleleFrequenciesWithNullToString() As String
        Dim j, k As Integer
        Dim p As Double
        Dim result As String
        For j = 0 To NLoci - 1
            result &= "Locus: " & LocusIDs(j) & vbCrLf
            If NullPresent(j) = True Then
                result &= "NULL" & vbTab
                p = NullFrequency(j)
                result &= Format(p, "0.0000") & vbCrLf
            End If
            For k = 0 To NAlleles(j) - 1
                result &= AlleleIDs(j, k) & vbTab
                p = AlleleFrequenciesNullAdjusted(j, k)
                If p = 0 Then
                    result &= "-" & vbCrLf
                End If
                If p > 0 Then
                    result &= Format(p, "0.0000") & vbCrLf
                End If
            Next k
            If j < NLoci - 1 Then
                result &= vbCrLf
            End If
        Next j
        Return result
    End Function

    ''' <summary>
    ''' Fits one locus where a visible homozygote ii has probability (1 - beta)(p_i^2 + 2 p_i pn), a
    ''' heterozygote ij has (1 - beta) 2 p_i p_j, and a blank genotype has (1 - beta) pn^2 + beta.
    ''' The incoming length of p sets the number of alleles, and its contents are discarded; results
    ''' return through p, pn and beta.
    ''' </summary>
    Public Sub EstimateNullAlleleFrequencyForLocus_EM(ByVal Counts(,) As Integer, ByVal nmm As Integer, ByRef p() As Double, ByRef pn As Double, ByRef beta As Double)
        Dim delta As Double
        Dim c, index As Integer
        Dim allele As Integer
        allele = p.Length
        ReDim p(allele - 1)
        Dim AddTerm As Integer
        Dim Observed As Integer
        Dim pnew(allele - 1) As Double
        Dim betaNew As Double
        Dim nn As Integer
        nn = NInds

        Dim sum, p_i As Double
        ' BrokenStickNumbers gets one extra term: the first allele terms seed p and the last seeds
        ' pn, and beta starts at 0.1 times RandomDouble().
        Dim terms() As Double = BrokenStickNumbers(allele + 1)
        For index = 0 To allele - 1
            p(index) = terms(index)
        Next index
        pn = terms(allele)

        beta = 0.1 * RandomDouble()

        Do
            ' A homozygote ii is really ii with weight p_i and i-null with weight 2 pn, so it
            ' holds 2 (p_i + pn) / (p_i + 2 pn) copies of i. For p_i = 0.3 and pn = 0.1, that is
            ' 0.8 / 0.5 = 1.6. Each heterozygote adds one copy, read from the upper triangle.
            For index = 0 To allele - 1
                Observed = Counts(index, index)
                p_i = p(index)
                pnew(index) = (2 * Observed * (p_i + pn)) / (p_i + 2 * pn)
                For c = 0 To allele - 1
                    If index <> c Then
                        If index < c Then AddTerm = Counts(index, c)
                        If c < index Then AddTerm = Counts(c, index)
                        pnew(index) = pnew(index) + AddTerm
                    End If
                Next c
                ' A blank individual is a beta failure with posterior weight beta / (beta + (1 -
                ' beta) pn^2), and then carries 2 p_i expected copies of i; dividing by 2 nn turns
                ' copies into a frequency.
                pnew(index) = pnew(index) + (2 * nmm * beta / (beta + pn ^ 2 - beta * pn ^ 2)) * p_i
                pnew(index) = pnew(index) / (2 * nn)
            Next index

            sum = 0
            For index = 0 To allele - 1
                Observed = Counts(index, index)
                p_i = p(index)
                ' A homozygote ii holds one null copy with posterior weight 2 pn / (p_i + 2 pn).
                ' Blank individuals add 2 null copies when they are null homozygotes and 2 pn
                ' copies when they are beta failures.
                sum = sum + Observed * (2 * pn) / (p_i + 2 * pn)
            Next index
            sum = sum + (2 * nmm * ((1 - beta) * pn ^ 2 + beta * pn) / (beta + pn ^ 2 - beta * pn ^ 2))
            sum = sum / (2 * nn)

            ' The new beta is the blank share of individuals times the posterior chance that a
            ' blank is a failure rather than a null homozygote.
            betaNew = ((nmm / nn) * (beta / (beta + pn ^ 2 - beta * pn ^ 2)))
            ' The loop stops when the summed absolute change over all frequencies, pn and beta is
            ' at most 1e-8; there is no iteration cap.
            delta = 0
            For index = 0 To allele - 1
                delta = delta + Math.Abs(p(index) - pnew(index))
                p(index) = pnew(index)
                pnew(index) = 0
            Next index
            delta = delta + Math.Abs(pn - sum)
            pn = sum
            sum = 0

            delta = delta + Math.Abs(beta - betaNew)
            beta = betaNew

            betaNew = 0
        Loop Until delta <= 0.00000001

    End Sub

    ''' <summary>
    ''' The return type is undeclared, so the value comes back as Object and the caller wraps it in
    ''' CDbl. Cells with zero count are skipped, so Log(0) is never taken for them.
    ''' </summary>
    Public Function LogLikelihoodAlleleFrequencies(ByVal Counts(,) As Integer, ByVal nmm As Integer, ByVal p() As Double, ByVal pn As Double, ByVal beta As Double)
        Dim i, j As Integer
        Dim temp As Double
        Dim add As Double
        Dim allele As Integer
        allele = p.Length
        For i = 0 To allele - 1
            For j = i To allele - 1
                If Counts(i, j) > 0 Then
                    If i = j Then
                        temp = (1 - beta) * p(i) ^ 2 + (1 - beta) * 2 * p(i) * pn
                        ' A zero probability for an observed genotype would give minus infinity,
                        ' so error 9999 is raised instead.
                        If temp = 0 And Counts(i, j) > 0 Then
                            Err.Raise(9999)
                        End If
                        add += Counts(i, j) * Math.Log(temp)
                    End If
                    If i <> j Then
                        temp = (1 - beta) * 2 * p(i) * p(j)
                        If temp = 0 And Counts(i, j) > 0 Then
                            Err.Raise(9999)
                        End If
                        add += Counts(i, j) * Math.Log(temp)
                    End If
                End If
            Next j
        Next i

        temp = (1 - beta) * pn ^ 2 + beta
        ' When nmm is 0 and temp is 0, Log gives minus infinity and 0 times that is NaN, which the
        ' check below turns into error 9999.
        If temp = 0 And nmm > 0 Then Err.Raise(9999)
        add += nmm * Math.Log(temp)
        If Double.IsNaN(add) = True Then
            Err.Raise(9999)
        End If

        Return add
    End Function

    Public Sub CalculateListOfGenotypeCounts()

    End Sub

    ''' <summary>
    ''' The parameters are individuals, loci, alleles, then the chance of blanking a genotype;
    ''' mmNAlleles includes the allele that becomes null.
    ''' </summary>
    Public Sub SimulateGenotypesFromBrokenStickAlleleFrequenices_WithNullAllele(ByVal mmNInds As Integer, ByVal mmNLoci As Integer, ByVal mmNAlleles As Integer, ByVal MissingDataRate As Double)
        Dim i, j, k, a, b As Integer
        Dim count As Integer
        SimulateGenotypesFromBrokenStickFrequencies(mmNInds, mmNLoci, mmNAlleles, False)
        ' The highest index, mmNAlleles - 1, is set aside as the null, leaving mmNAlleles - 1
        ' visible alleles per locus.
        For j = 0 To NLoci - 1
            NAlleles(j) = mmNAlleles - 1
        Next j
        MaxNAlleles = mmNAlleles - 1
        ReDim AlleleFrequenciesParametric(NLoci - 1, MaxNAlleles - 1)
        ReDim NullFrequencyParametric(NLoci - 1)
        ReDim BetaParametric(NLoci - 1)
        Dim NullIndex As Integer = mmNAlleles - 1
        For j = 0 To mmNLoci - 1
            count = 0
            For i = 0 To mmNInds - 1
                ' Each individual is blanked independently at each locus, and BetaParametric
                ' records the share actually blanked, for example 3 of 60 gives 0.05.
                If RandomDouble() < MissingDataRate Then
                    count += 1
                    Genotypes(i, j, 0) = -1
                    Genotypes(i, j, 1) = -1
                End If
            Next i
            BetaParametric(j) = count / mmNInds
        Next j

        Dim n As Integer
        For j = 0 To mmNLoci - 1
            n = 0
            ' True frequencies count the copies of individuals that were not blanked, null copies
            ' included, so visible and null frequencies at a locus sum to 1. If every individual
            ' at a locus is blanked, n is 0 and the frequencies become NaN.
            For i = 0 To mmNInds - 1
                a = Genotypes(i, j, 0)
                b = Genotypes(i, j, 1)
                If a <> -1 Then
                    If a = NullIndex Then
                        NullFrequencyParametric(j) += 1
                    End If
                    If a <> NullIndex Then
                        AlleleFrequenciesParametric(j, a) += 1
                    End If
                    n += 1
                End If
                If b <> -1 Then
                    If b = NullIndex Then
                        NullFrequencyParametric(j) += 1
                    End If
                    If b <> NullIndex Then
                        AlleleFrequenciesParametric(j, b) += 1
                    End If
                    n += 1
                End If
            Next i
            For k = 0 To NAlleles(j) - 1
                AlleleFrequenciesParametric(j, k) /= n
            Next k
            NullFrequencyParametric(j) /= n
        Next j

        ' Hides the null: a null homozygote turns into a blank genotype, and a heterozygote with
        ' the null turns into a homozygote of its visible allele, so (2, null) becomes (2, 2).
        For i = 0 To mmNInds - 1
            For j = 0 To mmNLoci - 1
                a = Genotypes(i, j, 0)
                b = Genotypes(i, j, 1)
                If a = -1 And b = -1 Then
                    'do nothing
                ElseIf a = NullIndex And b = NullIndex Then
                    Genotypes(i, j, 0) = -1
                    Genotypes(i, j, 1) = -1
                Else
                    If a = NullIndex Then Genotypes(i, j, 0) = b
                    If b = NullIndex Then Genotypes(i, j, 1) = a
                End If
            Next j
        Next i

        ' This runs only after masking, so whatever it derives from Genotypes reflects the hidden
        ' null and the blanked genotypes.
        CalculateCountsFrequenciesSampleSizes()

    End Sub

End Class
