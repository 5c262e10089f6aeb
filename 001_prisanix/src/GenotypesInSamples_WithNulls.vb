''' <summary>
''' Estimates, for each population and locus, the frequency of a null (non-amplifying) allele, a
''' rate beta of blank genotypes, and adjusted frequencies of the visible alleles, using genotype
''' data held by CGenotypesInSamples. For loci flagged in NullPresent,
''' EstimateNullAlleleFrequencies_EM tallies each population's genotypes into an upper-triangular
''' count table plus a count of blanks. It then runs EstimateNullAlleleFrequencyForPopLocus_EM from
''' 100 random starts and keeps the run that LogLikelihoodAlleleFrequencies scores highest. Results
''' land in AlleleFrequenciesNullAdjusted, NullFrequency and BetaEstimated, which
''' AlleleFrequenciesToStringWithNulls formats, so estimation must run before formatting.
''' </summary>
Public Class GenotypesInSamples_WithNulls
    Inherits CGenotypesInSamples

    Private mNullPresent() As Boolean
    Public AlleleFrequenciesNullAdjusted(,,) As Double
    Public NullFrequency(,) As Double
    Public BetaEstimated(,) As Double

    Public Property NullPresent() As Boolean()
        Get
            ' Reading before any assignment allocates an all-False array of NLoci entries, so
            ' every locus defaults to having no null allele; NLoci must already be set.
            If mNullPresent Is Nothing Then ReDim mNullPresent(0 To NLoci - 1)
            Return mNullPresent
        End Get
        Set(ByVal Value As Boolean())
            mNullPresent = Value
        End Set
    End Property
    Public Function EstimateNullAlleleFrequencies_EM() As Double(,)
        'follows the methods outlined in Dempster et al. 1977


        Dim N_iterations As Integer = 100

        Dim i, j, k, l, m, n, AlleleA, AlleleB As Integer
        Dim nn, oo, Ln_like As Double
        Dim f As Integer
        Dim NNonNullAlleles As Integer

        ' These arrays are reallocated on each call, discarding earlier estimates; BetaEstimated
        ' stays 0 for loci without a null.
        ReDim AlleleFrequenciesNullAdjusted(0 To NPops - 1, 0 To NLoci - 1, 0 To MaxNAlleles - 1)
        ReDim NullFrequency(0 To NPops - 1, 0 To NLoci - 1)
        ReDim BetaEstimated(0 To NPops - 1, 0 To NLoci - 1)
        Dim AlleleFrequencyTemp_NullPresent() As Double
        Dim AlleleFrequencyInitial_NullPresent() As Double
        Dim BetaInitial_NullPresent, BetaTemp_NullPresent As Double
        Dim NullFrequencyTemp, LogLikelihood_LastParamEstimate, BetaInitial, NullFrequencyInitial As Double

        For n = 0 To NLoci - 1

            If Me.NullPresent(n) = False Then

                For i = 0 To NPops - 1
                    For j = 0 To Me.NAlleles(n) - 1
                        ' Loci without a null keep the base-class frequencies unchanged.
                        AlleleFrequenciesNullAdjusted(i, n, j) = mAlleleFrequencies(i, n, j)
                    Next
                    NullFrequency(i, n) = 0
                Next


            End If


            If Me.NullPresent(n) = True Then

                NNonNullAlleles = NAlleles(n)

                'iterate over populations
                For i = 0 To NPops - 1

                    ReDim AlleleFrequencyTemp_NullPresent(0 To NNonNullAlleles - 1)
                    ReDim AlleleFrequencyInitial_NullPresent(0 To NNonNullAlleles - 1)

                    Dim BCounts(,) As Integer
                    ' Counts individuals with either allele coded -1; the model treats them as
                    ' blank genotypes, either null homozygotes or failed amplifications.
                    Dim MissingAllele As Integer = 0
                    'organize genotype counts into the table
                    ReDim BCounts(0 To NNonNullAlleles - 1, 0 To NNonNullAlleles - 1)

                    For j = 0 To Me.NIndsPerPop(i) - 1
                        AlleleA = mGenotypes(i, j, n, 0)
                        AlleleB = mGenotypes(i, j, n, 1)
                        If AlleleA = -1 Or AlleleB = -1 Then
                            MissingAllele = MissingAllele + 1
                        Else
                            ' Ordering the pair puts each heterozygote in the upper triangle, so
                            ' 3/1 and 1/3 share cell (1,3); both EM routines read only cells with
                            ' row <= column. Allele codes serve directly as indices, so they must
                            ' lie in 0..NAlleles(n)-1.
                            If AlleleB < AlleleA Then Call Sorting.SwapIntegers(AlleleA, AlleleB)
                            BCounts(AlleleA, AlleleB) = BCounts(AlleleA, AlleleB) + 1
                        End If
                    Next

                    ' EM can stop at a local optimum, so each restart begins at a random point and
                    ' only the highest log-likelihood so far is kept; -1 marks that nothing has
                    ' been kept yet.
                    Ln_like = -999999
                    NullFrequencyInitial = -1
                    For k = 0 To N_iterations - 1
                        Call EstimateNullAlleleFrequencyForPopLocus_EM(NIndsPerPop(i), BCounts, MissingAllele, _
                                                                       AlleleFrequencyTemp_NullPresent, _
                                                                       NullFrequencyTemp, BetaTemp_NullPresent)

                        LogLikelihood_LastParamEstimate = Me.LogLikelihoodAlleleFrequencies(BCounts, MissingAllele, _
                                                                                            AlleleFrequencyTemp_NullPresent, _
                                                                                            NullFrequencyTemp, BetaTemp_NullPresent)


                        ' A log-likelihood of exactly 0 means no term contributed, such as an
                        ' empty table with no blanks, and such runs are ignored.
                        If LogLikelihood_LastParamEstimate <> 0 Then
                            If LogLikelihood_LastParamEstimate > Ln_like Then
                                Ln_like = LogLikelihood_LastParamEstimate
                                BetaInitial = BetaTemp_NullPresent
                                'save this set of parameter estimates
                                For j = 0 To NNonNullAlleles - 1
                                    AlleleFrequencyInitial_NullPresent(j) = AlleleFrequencyTemp_NullPresent(j)
                                Next
                                NullFrequencyInitial = NullFrequencyTemp
                            End If
                        End If

                    Next

                    For j = 0 To NAlleles(n) - 1
                        AlleleFrequenciesNullAdjusted(i, n, j) = AlleleFrequencyInitial_NullPresent(j)
                    Next
                    NullFrequency(i, n) = NullFrequencyInitial
                    ' The sentinel survives only when no restart was kept, which raises an error
                    ' instead of storing -1 as a frequency.
                    If NullFrequency(i, n) = -1 Then
                        Err.Raise(9999)
                    End If

                    BetaEstimated(i, n) = BetaInitial

                Next

            End If

        Next

        Return NullFrequency

    End Function
    Public Function AlleleFrequenciesToStringWithNulls() As String

        Dim LengthMaxID As Integer
        Dim i, j, k As Integer
        Dim tempString As New System.Text.StringBuilder

        For i = 0 To NPops - 1
            If Len(PopIDs(i)) > LengthMaxID Then
                LengthMaxID = Len(PopIDs(i))
            End If
        Next
        For j = 0 To NLoci - 1
            If Len(LocusIDs(j)) > LengthMaxID Then
                LengthMaxID = Len(LocusIDs(j))
            End If
        Next

        For j = 0 To NLoci - 1

            tempString.Append(LocusIDs(j) & vbNewLine)
            ' Padding the width of the longest population or locus ID plus four spaces aligns the
            ' allele ID header over the frequency columns below.
            tempString.Append(Space(LengthMaxID))
            tempString.Append(Space(4))

            ' Reads the backing field directly, so NullPresent must have been read or assigned
            ' before this call.
            If mNullPresent(j) = True Then
                tempString.Append("NULL ")
                tempString.Append(Space(2))
            End If

            For i = 0 To NAlleles(j) - 1
                tempString.Append(CStr(AlleleIDs(j, i)).PadRight(5))
                If i < NAlleles(j) - 1 Then tempString.Append(Space(2))
            Next

            tempString.Append(vbNewLine)

            For i = 0 To NPops - 1

                tempString.Append(PopIDs(i).PadRight(LengthMaxID) & Space(4))

                If mNullPresent(j) = True Then
                    ' The null frequency fills the extra first column, under the "NULL" header.
                    tempString.Append(Format(NullFrequency(i, j), "0.000"))
                    tempString.Append(Space(2))
                End If

                For k = 0 To NAlleles(j) - 1
                    tempString.Append(Format(AlleleFrequenciesNullAdjusted(i, j, k), "0.000"))
                    If k < NAlleles(j) - 1 Then tempString.Append(Space(2))
                Next
                tempString.Append(vbNewLine)

            Next
            If j < NLoci - 1 Then tempString.Append(vbNewLine & vbNewLine)

        Next

        Return tempString.ToString

    End Function

    ''' <summary>
    ''' Runs EM to convergence for one population and locus. The incoming length of p sets the
    ''' number of visible alleles, and p, pn and beta are overwritten with the estimates. Counts
    ''' holds genotypes in its upper triangle, nmm counts blanks and N is the number of individuals,
    ''' so expected counts are divided by 2N gene copies.
    ''' </summary>
    Public Sub EstimateNullAlleleFrequencyForPopLocus_EM(ByVal N As Integer, ByVal Counts(,) As Integer, ByVal nmm As Integer, ByRef p() As Double, ByRef pn As Double, ByRef beta As Double)

        Dim i, j As Integer 'indices
        Dim k, m As Integer
        Dim NoNullAlleles As Integer = p.Length
        ReDim p(0 To NoNullAlleles - 1) 'iterative estiamte of the allele frequency (not including the NULL allele)
        Dim pp(0 To NoNullAlleles - 1) As Double 'summation of the allele frequency and the frequency of the NULL allele
        Dim pn_new, beta_new As Double 'iterative estimate of the null allele frequency, and beta
        Dim dist, p_i As Double
        ' Starting frequencies are the NoNullAlleles+1 values from BrokenStickNumbers, the last
        ' going to the null allele.
        Dim Starts() As Double = RandomNumbers.BrokenStickNumbers(NoNullAlleles + 1)

        'get the allele frequencies
        For i = 0 To NoNullAlleles - 1
            p(i) = Starts(i)
        Next
        pn = Starts(NoNullAlleles)

        beta = 0.1 * RandomNumbers.RandomDouble()

        Do
            For i = 0 To NoNullAlleles - 1


                k = Counts(i, i)
                p_i = p(i)

                If p_i + 2 * pn > 0 Then
                    ' An apparent homozygote for i is either i/i or i/null, weighted p_i^2 and
                    ' 2*p_i*pn, so it carries on average 2(p_i+pn)/(p_i+2pn) copies of i; with
                    ' p_i=0.3 and pn=0.1 that is 0.8/0.5=1.6 copies, the remaining 0.4 being null.
                    pp(i) = (2 * k) * (p_i + pn) / (p_i + 2 * pn)
                End If

                For j = 0 To NoNullAlleles - 1
                    If i <> j Then
                        If i < j Then m = Counts(i, j)
                        If j < i Then m = Counts(j, i)
                        ' Each heterozygote containing i adds exactly one copy of i.
                        pp(i) += m
                    End If
                Next

                ' The denominator is the probability of a blank genotype, (1-beta)*pn^2+beta; a
                ' blank caused by amplification failure (weight beta) carries two copies drawn at
                ' frequency p_i. The guard skips the term when that probability is zero.
                If beta + pn ^ 2 - beta * pn ^ 2 > 0 Then
                    pp(i) += 2 * nmm * beta / (beta + pn ^ 2 - beta * pn ^ 2) * p_i
                End If

                pp(i) /= 2 * N

            Next

            pn_new = 0
            For i = 0 To NoNullAlleles - 1
                k = Counts(i, i)
                p_i = p(i)
                If p_i + 2 * pn > 0 Then
                    pn_new += k * (2 * pn) / (p_i + 2 * pn)
                End If
            Next
            If beta + pn ^ 2 - beta * pn ^ 2 > 0 Then
                ' A blank gives two null copies when it is a null homozygote and 2*pn on average
                ' when it is an amplification failure.
                pn_new += 2 * nmm * ((1 - beta) * pn ^ 2 + beta * pn) / (beta + pn ^ 2 - beta * pn ^ 2)
            End If
            pn_new /= (2 * N)

            If pn_new < 0 Then Call Err.Raise(9999)
            If pn_new > 1 Then Call Err.Raise(9999)
            If Double.IsNaN(pn_new) Then Call Err.Raise(9999)

            If beta + pn ^ 2 - beta * pn ^ 2 > 0 Then
                ' The new beta is the expected share of the N individuals whose blank comes from
                ' amplification failure rather than null homozygosity.
                beta_new = (nmm / N) * beta / (beta + pn ^ 2 - beta * pn ^ 2)
            End If
            If Double.IsNaN(beta) Then Call Err.Raise(9999)
            dist = 0
            ' Convergence is measured as the summed absolute change over all alleles, pn and beta;
            ' the loop has no iteration cap and ends only when that sum is at most 1e-8.
            For i = 0 To NoNullAlleles - 1
                dist += Math.Abs(p(i) - pp(i))
                p(i) = pp(i)
                pp(i) = 0
            Next
            dist += Math.Abs(pn - pn_new)
            pn = pn_new
            pn_new = 0
            dist += Math.Abs(beta - beta_new)
            beta = beta_new
            beta_new = 0

        Loop While dist > 0.00000001

    End Sub
    ''' <summary>
    ''' Scores a parameter set against the same count table and blank count by summing each count
    ''' times the log probability of its genotype class, so higher values mean a better fit.
    ''' </summary>
    Public Function LogLikelihoodAlleleFrequencies(ByVal Counts(,) As Integer, ByVal nmm As Integer, ByVal p() As Double, ByVal pn As Double, ByVal beta As Double)
        'for the Expectation-Maximization algorithm


        Dim i, j As Integer
        Dim TempIndex(0 To 1), TempID_A, TempID_B As Integer
        Dim P_genotype, PnonNull, Phet, Pnull_and_null As Double
        Dim NAlleles_NullPresent As Integer
        NAlleles_NullPresent = p.Length

        Dim LogLike As Double = 0

        For i = 0 To NAlleles_NullPresent - 1
            For j = i To NAlleles_NullPresent - 1
                If Counts(i, j) > 0 Then

                    If i = j Then
                        'Pnonnull= =(1-B31)*C31^2+(1-B31)*2*C31*$C$28
                        PnonNull = (1 - beta) * p(i) ^ 2 + (1 - beta) * 2 * p(i) * pn

                        ' A zero probability for an observed genotype would send the log to
                        ' negative infinity, so it is raised as an error instead.
                        If PnonNull = 0 And Counts(i, j) > 0 Then Call Err.Raise(9999)
                        LogLike = LogLike + Counts(i, j) * Math.Log(PnonNull)
                        If Double.IsNaN(LogLike) Then Call Err.Raise(9999)
                    End If

                    If i <> j Then
                        Phet = (1 - beta) * 2 * p(i) * p(j)

                        If Phet = 0 And Counts(i, j) > 0 Then Call Err.Raise(9999)
                        LogLike = LogLike + Counts(i, j) * Math.Log(Phet)
                        If Double.IsNaN(LogLike) Then Call Err.Raise(9999)
                    End If

                End If

            Next j
        Next i


        'NullxNull
        If nmm > 0 Then
            ' Blanks come from null homozygotes or from amplification failure, with probability
            ' (1-beta)*pn^2+beta, the same denominator used in the EM update.
            Pnull_and_null = (1 - beta) * pn ^ 2 + beta
            If Pnull_and_null = 0 Then Call Err.Raise(9999)
            LogLike += nmm * Math.Log(Pnull_and_null)
        End If


        If Double.IsNaN(LogLike) Then Call Err.Raise(9999)

        Return LogLike

    End Function
    Public Sub CalculateListOfGenotypeCounts()

    End Sub
End Class
