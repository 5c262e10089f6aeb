' Holds allele counts for each sample (population), locus and allele slot, read from a SPAM
' baseline or a GENEPOP file, and derives from them sample sizes, frequencies, expected
' heterozygosity, theta estimates, distance matrices and allelic richness. The counts and
' frequencies are three-dimensional arrays indexed (sample, locus, slot), and their last axis is
' sized to MaxNAlleles. NAlleles says how many slots at each locus are in use, and AlleleIDs maps
' each slot to its integer allele ID. Frequencies are computed lazily: any method that changes
' counts or the order of slots clears mblnCalculatedAlleleFrequencies, and the AlleleFrequencies
' getter rebuilds them from counts divided by SampleSizes. Loaders replace all of the state at
' once, and the SPAM loader then reorders the slots by ID. An optional Hierarchy groups samples
' into taxa at several levels, which NumberAllelesInTaxa uses.
Imports System.Windows.Forms

Public Class AlleleCountsInSamples

#Region " Data & Properties "
    ''' <summary>
    ''' Set by the loaders to the file name or to the GENEPOP reader's ID. mPopIDs has mNPops
    ''' entries and mLocusIDs has mNLoci entries, and every array below is indexed to match them.
    ''' </summary>
    Protected mID As String
    Protected mNPops As Integer
    Protected mPopIDs() As String
    Protected mLocusIDs() As String
    Protected mNLoci As Integer

    ''' <summary>
    ''' Assigned by OpenHierarchyFile and cleared by CloseHierarchy. NumberAllelesInTaxa raises
    ''' error 9999 unless both this field and HierarchyPresent are set.
    ''' </summary>
    Public Hierarchy As Hierarchy
    Public HierarchyPresent As Boolean

    ''' <summary>
    ''' Number of allele slots in use at each locus. While it is Nothing, the NAlleles getter fills
    ''' it through CountAlleles.
    ''' </summary>
    Private mNAlleles() As Integer
    ''' <summary>
    ''' Integer allele ID of each (locus, slot). While it is Nothing, the AlleleIDs getter fills it
    ''' with 1..n for each locus.
    ''' </summary>
    Private mAlleleIDs(,) As Integer
    ''' <summary>
    ''' Same shape as mAlleleCounts. It only holds current values while
    ''' mblnCalculatedAlleleFrequencies is True.
    ''' </summary>
    Private mAlleleFrequencies(,,) As Double
    ''' <summary>
    ''' Count of gene copies of each allele slot in each sample at each locus. Slots at or beyond
    ''' NAlleles(locus) are not read by the analyses.
    ''' </summary>
    Private mAlleleCounts(,,) As Integer
    Private mPath As String
    Private mMaxNAlleles As Integer

    ''' <summary>
    ''' Gene copies counted per (sample, locus). CalculateAlleleFrequencies divides counts by this
    ''' value, and a value of 0 marks missing data.
    ''' </summary>
    Private mSampleSizes(,) As Integer
    Private mAlleleCountsGlobal(,) As Integer
    Protected mblnCalculatedSampleSizes As Boolean
    'Computed from allele frequencies. When true, the frequencies have been calculated.
    Protected mblnCalculatedAlleleFrequencies As Boolean
    'Computed from the allele counts within samples. When true, these have been calculated.
    Protected mblnCalculatedAlleleCountsGlobal
    Private mAlleleCountsToString As String
    ''' <summary>
    ''' Cache for DataMissing. Both loaders reset it to Nothing so that it is rebuilt from the new
    ''' sample sizes.
    ''' </summary>
    Private mDataMissing(,) As Boolean

    Public ReadOnly Property ID() As String
        Get
            ID = mID
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Path = mPath
        End Get
    End Property

    Public ReadOnly Property LocusIDs() As String()
        Get
            LocusIDs = mLocusIDs
        End Get
    End Property

    Public ReadOnly Property PopIDs() As String()
        Get
            PopIDs = mPopIDs
        End Get
    End Property

    Public ReadOnly Property NPops() As Integer
        Get
            NPops = mNPops
        End Get
    End Property

    Public ReadOnly Property NLoci() As Integer
        Get
            NLoci = mNLoci
        End Get
    End Property

    ''' <summary>
    ''' Passes the current sample IDs so the hierarchy file can be matched against them. If opening
    ''' fails, the result stays at its default False and the existing Hierarchy is left as it was.
    ''' </summary>
    Public Function OpenHierarchyFile() As Boolean
        Dim Hier As New Hierarchy

        If Hier.OpenHierarchyFile(Me.PopIDs, "") Then
            Me.Hierarchy = Hier
            Me.HierarchyPresent = True
            OpenHierarchyFile = True
        End If
    End Function     'OpenHierarchyFile

    ''' <summary>
    ''' Clears both hierarchy fields together, so that NumberAllelesInTaxa raises on its next call.
    ''' </summary>
    Public Function CloseHierarchy() As Boolean
        Me.Hierarchy = Nothing
        Me.HierarchyPresent = False
    End Function

    ''' <summary>
    ''' Built once, on the first read, and then cached. An entry is True where the sample has zero
    ''' gene copies at the locus. Counts added later through AddAllele do not change the cached
    ''' array; only the loaders clear it.
    ''' </summary>
    Public ReadOnly Property DataMissing() As Boolean(,)
        Get
            Dim lngPop As Integer
            Dim lngLocus As Integer

            If mDataMissing Is Nothing Then
                ReDim mDataMissing(NPops - 1, NLoci - 1)
                For lngPop = 0 To NPops - 1
                    For lngLocus = 0 To NLoci - 1
                        If SampleSizes(lngPop, lngLocus) = 0 Then
                            mDataMissing(lngPop, lngLocus) = True
                        End If
                    Next lngLocus
                Next lngPop
            End If
            Return mDataMissing
        End Get
    End Property

    ''' <summary>
    ''' Sums counts over all samples for each (locus, slot). For example, if slot 0 of locus 0 has
    ''' counts 3 and 5 in two samples, the result is 8. The result is shaped (NLoci, MaxNAlleles)
    ''' and has no sample axis.
    ''' </summary>
    Public ReadOnly Property AlleleCountsGlobal() As Integer(,)
        Get
            Dim lngPop As Integer
            Dim lngLocus As Integer
            Dim lngAllele As Integer
            Dim lngCount As Integer

            If mAlleleCountsGlobal Is Nothing Or mblnCalculatedAlleleCountsGlobal = False Then
                ' ReDim without Preserve gives a zeroed array, so the sum starts from 0 every time
                ' it is rebuilt.
                ReDim mAlleleCountsGlobal(NLoci - 1, MaxNAlleles - 1)
                For lngPop = 0 To NPops - 1
                    For lngLocus = 0 To NLoci - 1
                        For lngAllele = 0 To NAlleles(lngLocus) - 1
                            lngCount = AlleleCounts(lngPop, lngLocus, lngAllele)
                            mAlleleCountsGlobal(lngLocus, lngAllele) = mAlleleCountsGlobal(lngLocus, lngAllele) + lngCount
                        Next lngAllele
                    Next lngLocus
                Next lngPop
            End If
            Return mAlleleCountsGlobal
        End Get
    End Property

    ''' <summary>
    ''' Builds one text block per locus. Each block has a header row of allele IDs, right-aligned in
    ''' 6 characters after a left margin as wide as the longest sample name plus 4, and then one row
    ''' of counts per sample, aligned the same way.
    ''' </summary>
    Public Function AlleleCountsToString() As String
        Dim sb As New System.Text.StringBuilder
        Dim intMaxNameLength As Integer
        Dim lngPop As Integer
        Dim lngLocus As Integer
        Dim lngAllele As Integer

        ' Finds the width of the longest sample name, so that every count column starts at the
        ' same offset.
        For lngPop = 0 To NPops - 1
            If Len(PopIDs(lngPop)) > intMaxNameLength Then
                intMaxNameLength = Len(PopIDs(lngPop))
            End If
        Next lngPop

        For lngLocus = 0 To NLoci - 1
            sb.Append("Locus: " & LocusIDs(lngLocus) & vbCrLf)
            sb.Append(Space(intMaxNameLength + 4))
            For lngAllele = 0 To NAlleles(lngLocus) - 1
                sb.Append(CStr(AlleleIDs(lngLocus, lngAllele)).PadLeft(6))
            Next lngAllele
            sb.AppendLine()
            For lngPop = 0 To NPops - 1
                sb.Append(PopIDs(lngPop).PadRight(intMaxNameLength + 4))
                For lngAllele = 0 To NAlleles(lngLocus) - 1
                    sb.Append(CStr(AlleleCounts(lngPop, lngLocus, lngAllele)).PadLeft(6))
                Next lngAllele
                sb.AppendLine()
            Next lngPop
            ' Puts a blank line between locus blocks, with none after the last block.
            If lngLocus < NLoci - 1 Then
                sb.AppendLine()
            End If
        Next lngLocus

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds a header line of locus IDs separated by tabs, followed by one line per sample whose
    ''' sizes are padded to 6 characters and separated by tabs. The last line has no trailing line
    ''' break.
    ''' </summary>
    Public Function SampleSizesToString() As String
        Dim lngLocus As Integer
        Dim intMaxNameLength As Integer
        Dim lngPop As Integer
        Dim strLine As String
        Dim strResult As String

        For lngPop = 0 To NPops - 1
            If Len(PopIDs(lngPop)) > intMaxNameLength Then
                intMaxNameLength = Len(PopIDs(lngPop))
            End If
        Next lngPop

        strResult = vbTab
        For lngLocus = 0 To NLoci - 1
            strResult &= LocusIDs(lngLocus)
            If lngLocus < NLoci - 1 Then
                strResult &= vbTab
            End If
        Next lngLocus
        strResult &= vbCrLf

        For lngPop = 0 To NPops - 1
            strLine = PopIDs(lngPop).PadRight(intMaxNameLength + 4)
            For lngLocus = 0 To NLoci - 1
                strLine &= CStr(SampleSizes(lngPop, lngLocus)).PadLeft(6)
                If lngLocus < NLoci - 1 Then
                    strLine &= vbTab
                End If
            Next lngLocus
            If lngPop < NPops - 1 Then
                strLine &= vbCrLf
            End If
            strResult &= strLine
        Next lngPop

        Return strResult
    End Function

#End Region

#Region " Analysis "
    '====================================================================
    Public Function ThetaWC() As Double
        ' Computes one theta estimate for all samples together, as a ratio of sums. For each locus
        ' it finds the mean sample size and an nc-style size term. For each allele it finds the
        ' pooled frequency and the weighted variance of the sample frequencies, then adds one
        ' numerator term and one denominator term. Both sums run over all loci and alleles before
        ' the single division at the end. It needs at least two samples and a mean sample size
        ' above 1 at every locus, or a division by zero occurs.
        Dim intNumerator As Double
        Dim intDenominator As Double
        Dim intNPs As Integer
        Dim lngPop As Integer
        Dim lngLocus As Integer
        Dim lngAllele As Integer
        Dim lngAlleleSum As Integer
        Dim dblAi As Double
        Dim s2 As Double
        Dim hatp As Double
        Dim dblHi As Double
        Dim lngSum_Ni_Squared As Integer
        Dim lngSum_Ni As Integer
        Dim intNi As Integer
        Dim dblNc As Double
        Dim dblNASum As Double
        Dim dblC1 As Double
        Dim dblC2 As Double
        Dim dblNCSum As Double

        intNPs = NPops
        intNumerator = 0#
        intDenominator = 0#
        For lngLocus = 0 To NLoci - 1
            lngSum_Ni = 0
            lngSum_Ni_Squared = 0
            For lngPop = 0 To intNPs - 1
                lngSum_Ni = lngSum_Ni + SampleSizes(lngPop, lngLocus)
                lngSum_Ni_Squared = lngSum_Ni_Squared + SampleSizes(lngPop, lngLocus) ^ 2
            Next lngPop
            ' Mean sample size at this locus. For example, sample sizes 10 and 20 give 15.
            dblNc = lngSum_Ni / intNPs
            ' Same sizes: (30 - (100 + 400) / 30) / (2 - 1) = 13.33. This value is below the mean
            ' when the sample sizes differ and equal to it when they are all the same.
            s2 = 1 / (intNPs - 1) * (lngSum_Ni - lngSum_Ni_Squared / lngSum_Ni)

            For lngAllele = 0 To NAlleles(lngLocus) - 1
                lngAlleleSum = 0
                For lngPop = 0 To intNPs - 1
                    lngAlleleSum = lngAlleleSum + AlleleCounts(lngPop, lngLocus, lngAllele)
                Next lngPop
                ' Pooled allele frequency over all samples. For example, counts 4 and 6 out of 30
                ' gene copies give 1/3.
                dblAi = lngAlleleSum / lngSum_Ni

                dblHi = 0#
                ' Weighted variance of the sample frequencies around the pooled frequency, with
                ' each sample weighted by its size. It is divided by (r - 1) and by the mean size
                ' on the two lines that follow.
                For lngPop = 0 To intNPs - 1
                    intNi = SampleSizes(lngPop, lngLocus)
                    hatp = AlleleFrequencies(lngPop, lngLocus, lngAllele)
                    dblHi = dblHi + (intNi * (hatp - dblAi) ^ 2)
                Next lngPop
                dblHi = dblHi / (intNPs - 1)
                dblHi = dblHi / dblNc

                ' Numerator term for this allele: the variance, minus a correction built from p(1
                ' - p) and the variance, scaled by 1 / (mean size - 1).
                dblNASum = dblAi * (1 - dblAi) - ((intNPs - 1) / intNPs) * dblHi
                dblNASum = dblNASum / (dblNc - 1)
                dblNASum = dblHi - dblNASum

                ' Denominator term: p(1 - p) weighted by (nc - 1) / (mean - 1), plus the variance
                ' weighted by the size-spread factor and divided by r.
                dblC1 = (s2 - 1) / (dblNc - 1)
                dblC1 = dblC1 * dblAi * (1 - dblAi)
                dblC2 = 1 + (intNPs - 1) * (dblNc - s2) / (dblNc - 1)
                dblC2 = dblC2 * dblHi / intNPs
                dblNCSum = dblC1 + dblC2

                'Above is for one allele. Need to sum across alleles:
                intNumerator = intNumerator + dblNASum
                intDenominator = intDenominator + dblNCSum

                'End of loop over alleles
            Next lngAllele

            'End of loop over loci
        Next lngLocus

        ' The denominator is zero when nothing varies. For example, when every sample is fixed for
        ' the same allele, p(1 - p) and the variance are both 0, and the sentinel -999 is
        ' returned.
        If intDenominator <> 0 Then
            Return intNumerator / intDenominator
        End If
        Return -999
    End Function
    '====================================================================
    Public Function Ds_Dornelor() As Double(,)
        ' Scales the Ds matrix by D = H / (1 - H), where H is HexpGlobal. For example, H = 0.75
        ' gives D = 3, so each distance is divided by 3.
        Dim tmpDsMatrix(,) As Double
        Dim tmpResult(,) As Double
        Dim dblHexp As Double
        Dim dblD As Double
        Dim i As Double
        Dim j As Double

        tmpDsMatrix = Ds()
        ReDim tmpResult(NPops - 1, NPops - 1)

        'Compute Heterozygosity within samples averaged across populations and loci
        dblHexp = HexpGlobal

        ' Only when 0 < H < 1 is D positive, so the matrix is scaled only in that case. H = 0 or H
        ' = 1 sets D to 0. H > 1 leaves D at 0, and H < 0 makes D negative. In each of those cases
        ' every entry ends as 0.
        If dblHexp < 1 Then
            dblD = dblHexp / (1 - dblHexp)
        End If
        If dblHexp = 1 Then
            dblD = 0
        End If

        For i = 0 To NPops - 1
            For j = 0 To NPops - 1
                If dblD > 0 Then
                    tmpResult(i, j) = tmpDsMatrix(i, j) / dblD
                End If
                If dblD = 0 Then
                    'I am assuming that if the heterozygosity is 0.0 that I should report
                    'p-hat(i,j) as 1.0 and therefore Ds=0.0
                    tmpResult(i, j) = 0.0
                End If
            Next j
        Next i

        Return tmpResult
    End Function
    '====================================================================
    Public Function Ds() As Double(,)
        ' Builds a symmetric sample-by-sample distance matrix. For each unordered pair it averages
        ' over loci the within-sample sums of squared frequencies Jx and Jy and the cross sum Jxy,
        ' and sets the distance to -ln(Jxy / sqrt(Jx * Jy)). The diagonal stays 0 from the ReDim.
        ' For example, two samples fixed for the same allele give Jx = Jy = Jxy = 1 and a distance
        ' of 0.
        Dim dblHetI As Double
        Dim dblHetJ As Double
        Dim dblHetIJ As Double
        Dim dblAvgHetI As Double
        Dim dblAvgHetJ As Double
        Dim dblAvgHetIJ As Double
        Dim DsMatrix(,) As Double
        Dim lngPopI As Integer
        Dim lngPopJ As Integer
        Dim lngLocus As Integer
        Dim lngAllele As Integer

        ReDim DsMatrix(NPops - 1, NPops - 1)

        'The first loop goes through all pairs of pops. For one pair of pops, step through all the loci.
        'All the sums and ranges are over Loci and, for the second part of the equation, over alleles.
        For lngPopI = 0 To NPops - 1
            For lngPopJ = lngPopI + 1 To NPops - 1
                dblAvgHetI = 0
                dblAvgHetJ = 0
                dblAvgHetIJ = 0

                For lngLocus = 0 To NLoci - 1
                    'Zero out from last run of alleles at one locus.
                    dblHetI = 0
                    dblHetJ = 0
                    dblHetIJ = 0

                    ' Jx and Jy are sums of squared frequencies, while Jxy is the sum of the
                    ' products of the two samples' frequencies for each slot.
                    For lngAllele = 0 To NAlleles(lngLocus) - 1
                        dblHetI = dblHetI + AlleleFrequencies(lngPopI, lngLocus, lngAllele) ^ 2
                        dblHetJ = dblHetJ + AlleleFrequencies(lngPopJ, lngLocus, lngAllele) ^ 2
                        dblHetIJ = dblHetIJ + (AlleleFrequencies(lngPopI, lngLocus, lngAllele)) * (AlleleFrequencies(lngPopJ, lngLocus, lngAllele))
                    Next lngAllele

                    ' Within-sample sums are corrected for sample size as (n*J - 1)/(n - 1), as
                    ' in Hexp; the cross term is not. A sample size of 1 divides by zero.
                    dblHetI = (dblHetI * SampleSizes(lngPopI, lngLocus) - 1) / (SampleSizes(lngPopI, lngLocus) - 1)
                    dblHetJ = (dblHetJ * SampleSizes(lngPopJ, lngLocus) - 1) / (SampleSizes(lngPopJ, lngLocus) - 1)

                    'Add the values at this locus to the totals.
                    dblAvgHetI = dblAvgHetI + dblHetI
                    dblAvgHetJ = dblAvgHetJ + dblHetJ
                    dblAvgHetIJ = dblAvgHetIJ + dblHetIJ

                Next lngLocus
                'Divide sum across loci by number of loci to get the average across loci
                dblAvgHetI = dblAvgHetI / NLoci
                dblAvgHetJ = dblAvgHetJ / NLoci
                dblAvgHetIJ = dblAvgHetIJ / NLoci

                ' A product that is not positive would make the square root or the logarithm
                ' undefined, so the sentinel 9999 is stored instead. If the two samples share no
                ' allele, Jxy is 0, Math.Log returns negative infinity, and the entry becomes
                ' positive infinity.
                If dblAvgHetI * dblAvgHetJ > 0 Then
                    DsMatrix(lngPopI, lngPopJ) = -(System.Math.Log(dblAvgHetIJ / Math.Sqrt(dblAvgHetJ * dblAvgHetI)))
                Else
                    DsMatrix(lngPopI, lngPopJ) = 9999
                End If
                ' Mirrors the entry, so that each pair is computed only once.
                DsMatrix(lngPopJ, lngPopI) = DsMatrix(lngPopI, lngPopJ)
            Next lngPopJ
        Next lngPopI

        Return DsMatrix

    End Function

    '====================================================================
    Public Function ThetaWCPairwise() As Double(,)
        ' Applies the same estimator as ThetaWC to each pair of samples, with r fixed at 2. It
        ' returns a symmetric matrix whose diagonal is 0, with -999 where a pair's denominator
        ' sums to 0. Numerator and denominator terms are summed over all loci and alleles of the
        ' pair before dividing. Both samples need data at every locus, with a mean size above 1.
        Dim dblNc As Double
        Dim dblAMinusNSum As Double

        Dim lngPopA As Integer
        Dim lngPopB As Integer
        Dim lngLocus As Integer
        Dim lngAllele As Integer
        Dim lngSampleSizeA As Integer
        Dim lngSampleSizeB As Integer
        Dim lngSampleSizeAB As Integer
        Dim dblAllelePfreqSampleA As Double
        Dim dblAllelePfreqSampleB As Double
        Dim dblAllelePfreqSampleAB As Double
        Dim lngNA2PlusNB2 As Integer
        Dim dblA As Double
        Dim dblACorrected As Double
        Dim dblSumA As Double
        Dim dblSumB As Double
        Dim dblBeta As Double

        Dim dblAlpha As Double
        Dim dblBetaPart1 As Double
        Dim dblBetaPart2 As Double
        Dim tmpPairwise(,) As Double

        Dim NPs As Integer

        dblSumA = 0.0
        dblSumB = 0.0

        NPs = NPops
        ReDim tmpPairwise(NPs - 1, NPs - 1)
        For lngPopA = 0 To NPs - 1
            For lngPopB = lngPopA + 1 To NPs - 1

                ' The sums are reset for each pair, so that no pair carries terms from the one
                ' before.
                dblSumA = 0.0
                dblSumB = 0.0

                'For a given pair of pops, step through all the loci. Summations below are over loci.
                For lngLocus = 0 To NLoci - 1

                    lngSampleSizeA = SampleSizes(lngPopA, lngLocus)
                    lngSampleSizeB = SampleSizes(lngPopB, lngLocus)
                    lngSampleSizeAB = lngSampleSizeA + lngSampleSizeB
                    ' Sum of the squared sizes. Pow returns a Double, which is stored in an
                    ' Integer.
                    lngNA2PlusNB2 = (System.Math.Pow(lngSampleSizeA, 2.0)) + (System.Math.Pow(lngSampleSizeB, 2.0))
                    ' Mean size of the two samples. For example, nA = 10 and nB = 20 give 15.
                    dblNc = (lngSampleSizeAB) / 2.0
                    ' The nc-style term for two samples. With the same sizes, 30 - 500 / 30 =
                    ' 13.33.
                    dblAMinusNSum = lngSampleSizeAB - lngNA2PlusNB2 / lngSampleSizeAB

                    For lngAllele = 0 To NAlleles(lngLocus) - 1
                        dblAllelePfreqSampleA = AlleleFrequencies(lngPopA, lngLocus, lngAllele)
                        dblAllelePfreqSampleB = AlleleFrequencies(lngPopB, lngLocus, lngAllele)
                        ' Frequency of the pooled pair, weighted by size. For example, pA = 0.2
                        ' with nA = 10 and pB = 0.5 with nB = 20 give (2 + 10) / 30 = 0.4.
                        dblAllelePfreqSampleAB = ((lngSampleSizeA * dblAllelePfreqSampleA) + (lngSampleSizeB * dblAllelePfreqSampleB)) / (lngSampleSizeA + lngSampleSizeB)

                        ' Weighted variance of the two frequencies around the pooled one. The
                        ' divisor r - 1 is 1 here, so the variance is divided only by the mean
                        ' size.
                        dblA = ((lngSampleSizeA * System.Math.Pow((dblAllelePfreqSampleA - dblAllelePfreqSampleAB), 2.0)) + _
                               (lngSampleSizeB * System.Math.Pow(dblAllelePfreqSampleB - dblAllelePfreqSampleAB, 2.0))) / dblNc

                        ' Numerator term, as in ThetaWC with (r - 1) / r = 0.5.
                        dblACorrected = dblA - (1 / (dblNc - 1)) * (((dblAllelePfreqSampleAB) * (1 - dblAllelePfreqSampleAB)) - (0.5 * (dblA)))

                        ' Denominator term: p(1 - p) weighted by (nc - 1) / (mean - 1), plus the
                        ' variance scaled by the size-spread factor and divided by r = 2.
                        dblAlpha = (dblAMinusNSum - 1) / (dblNc - 1)
                        dblBetaPart1 = dblAlpha
                        dblBetaPart1 = dblBetaPart1 * (dblAllelePfreqSampleAB * (1 - dblAllelePfreqSampleAB))
                        dblBetaPart2 = 1 + (dblNc - dblAMinusNSum) / (dblNc - 1)
                        dblBetaPart2 = dblBetaPart2 * ((dblA) / 2)

                        dblBeta = dblBetaPart1 + dblBetaPart2
                        dblSumA = dblSumA + dblACorrected
                        dblSumB = dblSumB + dblBeta
                    Next lngAllele
                Next lngLocus

                ' A denominator of zero happens when both samples are fixed for the same allele at
                ' every locus. The pair then gets -999.
                If dblSumB <> 0 Then
                    tmpPairwise(lngPopA, lngPopB) = dblSumA / dblSumB
                End If
                If dblSumB = 0.0 Then
                    tmpPairwise(lngPopA, lngPopB) = -999
                End If
                tmpPairwise(lngPopB, lngPopA) = tmpPairwise(lngPopA, lngPopB)
            Next lngPopB
        Next lngPopA
        Return tmpPairwise
    End Function
    '====================================================================
    Public Sub CountAlleles()
        ' output is an array of number of alleles at each locus
        Dim lngLocus As Integer
        ' Counts, for each locus, the slots whose count summed over all samples is positive. It
        ' scans the whole allocated allele axis because the number of slots in use is not yet
        ' known. A slot with a total of zero is not counted, even if it lies before used slots.
        Dim lngAllele As Integer
        Dim lngPop As Integer
        Dim lngCount As Integer

        ReDim mNAlleles(NLoci - 1)

        'for all loci in all pops, record the number of alleles.
        For lngLocus = 0 To NLoci - 1
            For lngAllele = 0 To AlleleCounts.GetUpperBound(2)
                lngCount = 0
                For lngPop = 0 To NPops - 1
                    lngCount = lngCount + AlleleCounts(lngPop, lngLocus, lngAllele)
                Next lngPop
                If lngCount > 0 Then mNAlleles(lngLocus) = mNAlleles(lngLocus) + 1
            Next lngAllele
        Next lngLocus

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Records one gene copy with ID strID for sample pop at locus. It looks for a slot with that
    ''' ID. If none is found, it appends a new slot and widens both arrays when this locus becomes
    ''' the widest. It then increments the slot count and the sample size. For example, a locus with
    ''' IDs {100, 102} and MaxNAlleles = 2 that receives "104" gets NAlleles = 3, arrays widened to
    ''' 3 slots, slot 2 set to ID 104 and its count set to 1.
    ''' </summary>
    Public Sub AddAllele(ByVal pop As Integer, ByVal locus As Integer, ByVal strID As String)
        Dim lngPopAllele As Integer
        Dim blnFound As Boolean

        mAlleleCountsToString = ""
        blnFound = False
        ' The Integer ID is compared with the String. After Exit For, lngPopAllele holds the
        ' matching slot.
        For lngPopAllele = 0 To NAlleles(locus) - 1
            If AlleleIDs(locus, lngPopAllele) = strID Then
                blnFound = True
                Exit For
            End If
        Next lngPopAllele
        If blnFound = False Then
            NAlleles(locus) = NAlleles(locus) + 1
            If NAlleles(locus) > MaxNAlleles Then
                MaxNAlleles = NAlleles(locus)
                ' ReDim Preserve may only change the last dimension. The allele axis is last in
                ' both arrays, so growing it keeps every existing value.
                ReDim Preserve AlleleIDs(NLoci - 1, MaxNAlleles - 1)
                ReDim Preserve AlleleCounts(NPops - 1, NLoci - 1, MaxNAlleles - 1)
            End If
            ' CInt raises for text that is not an integer, so strID must be numeric.
            AlleleIDs(locus, NAlleles(locus) - 1) = CInt(strID)
            AlleleCounts(pop, locus, NAlleles(locus) - 1) = AlleleCounts(pop, locus, NAlleles(locus) - 1) + 1
        End If
        If blnFound = True Then
            AlleleCounts(pop, locus, lngPopAllele) = AlleleCounts(pop, locus, lngPopAllele) + 1
        End If
        ' Both flags are cleared so that the next read of frequencies or global counts recomputes
        ' them, including the new count.
        mblnCalculatedAlleleCountsGlobal = False
        mblnCalculatedAlleleFrequencies = False
        ' mSampleSizes must already be allocated with the same sample and locus bounds.
        mSampleSizes(pop, locus) = mSampleSizes(pop, locus) + 1
    End Sub

    ''' <summary>
    ''' Registers an allele ID at a locus without counting any gene copy. New slots start with zero
    ''' counts in every sample. The frequency flag is cleared only when the arrays are widened.
    ''' </summary>
    Public Sub AddAlleleID(ByVal locus As Integer, ByVal strID As String)
        Dim lngPopAllele As Integer
        Dim blnFound As Boolean

        mAlleleCountsToString = ""
        For lngPopAllele = 0 To NAlleles(locus) - 1
            If AlleleIDs(locus, lngPopAllele) = strID Then
                blnFound = True
                Exit For
            End If
        Next lngPopAllele
        If blnFound = False Then
            NAlleles(locus) = NAlleles(locus) + 1
            If NAlleles(locus) > MaxNAlleles Then
                MaxNAlleles = NAlleles(locus)
                ReDim Preserve AlleleIDs(NLoci - 1, MaxNAlleles - 1)
                ReDim Preserve AlleleCounts(NPops - 1, NLoci - 1, MaxNAlleles - 1)
                mblnCalculatedAlleleFrequencies = False
            End If
            AlleleIDs(locus, NAlleles(locus) - 1) = CInt(strID)
        End If
    End Sub

    ''' <summary>
    ''' Returns the slot index for strID at locus. If the ID is absent and blnAddID is True, it
    ''' appends a slot and returns its index. If blnAddID is False, it returns -1. Counts and sample
    ''' sizes are not changed.
    ''' </summary>
    Public Function AlleleNumber(ByVal locus As Integer, ByVal strID As String, Optional ByVal blnAddID As Boolean = True) As Integer
        Dim i As Integer

        mAlleleCountsToString = ""
        For i = 0 To NAlleles(locus) - 1
            If AlleleIDs(locus, i) = strID Then
                AlleleNumber = i
                Exit Function
            End If
        Next i

        If blnAddID Then
            NAlleles(locus) = NAlleles(locus) + 1
            i = NAlleles(locus) - 1
            If NAlleles(locus) > MaxNAlleles Then
                ' NAlleles has grown by exactly one, so widening MaxNAlleles by one is enough to
                ' hold the new slot.
                MaxNAlleles = MaxNAlleles + 1
                ReDim Preserve mAlleleIDs(NLoci - 1, MaxNAlleles - 1)
                ReDim Preserve mAlleleCounts(NPops - 1, NLoci - 1, MaxNAlleles - 1)
                mblnCalculatedAlleleFrequencies = False
            End If
            mAlleleIDs(locus, i) = strID
            AlleleNumber = i

        Else
            AlleleNumber = -1
        End If

    End Function

    ''' <summary>
    ''' The getter returns the array itself, so callers that assign NAlleles(locus) change mNAlleles
    ''' in place. AddAllele and RemoveAllelesWithZeroCount rely on this.
    ''' </summary>
    Public Property NAlleles() As Integer()
        Get
            If mNAlleles Is Nothing Then
                CountAlleles()
            End If
            NAlleles = mNAlleles
        End Get
        Set(ByVal Value As Integer())
            mNAlleles = Value
        End Set
    End Property

    ''' <summary>
    ''' When no IDs are stored, the getter numbers the slots at each locus 1..n. For example, a
    ''' locus with 3 alleles gets IDs 1, 2 and 3. The filled array is kept, so later reads return
    ''' the same IDs.
    ''' </summary>
    Public Property AlleleIDs() As Integer(,)
        Get
            Dim i As Integer
            Dim j As Integer

            If mAlleleIDs Is Nothing Then
                ReDim mAlleleIDs(NLoci - 1, MaxNAlleles - 1)
                For i = 0 To NLoci - 1
                    For j = 0 To NAlleles(i) - 1
                        mAlleleIDs(i, j) = j + 1
                    Next j
                Next i
            End If
            Return mAlleleIDs
        End Get
        Set(ByVal Value As Integer(,))
            mAlleleIDs = Value
        End Set
    End Property

    ''' <summary>
    ''' Recomputes the frequencies when the flag is False. The setter stores the frequencies it is
    ''' given and marks them as current, without checking them against the counts.
    ''' </summary>
    Public Property AlleleFrequencies() As Double(,,)
        Get
            If mblnCalculatedAlleleFrequencies = False Then
                CalculateAlleleFrequencies()
                Return mAlleleFrequencies
            ElseIf mblnCalculatedAlleleFrequencies = True Then
                Return mAlleleFrequencies
            Else : Return Nothing
            End If

        End Get
        Set(ByVal Value As Double(,,))
            mAlleleFrequencies = Value
            mblnCalculatedAlleleFrequencies = True
        End Set
    End Property

    Public Property AlleleCounts() As Integer(,,)
        Get
            AlleleCounts = mAlleleCounts
        End Get
        Set(ByVal Value As Integer(,,))
            mAlleleCounts = Value
        End Set
    End Property

    ''' <summary>
    ''' A stored value of 0 means not yet known. In that case the getter takes the largest entry of
    ''' mNAlleles, which must already be filled. For example, NAlleles {3, 7, 5} gives 7. A value
    ''' set through the setter is returned as it is.
    ''' </summary>
    Public Property MaxNAlleles() As Integer
        Get
            Dim lngLocus As Integer

            If mMaxNAlleles = 0 Then
                For lngLocus = 0 To NLoci - 1
                    If mNAlleles(lngLocus) > mMaxNAlleles Then
                        mMaxNAlleles = mNAlleles(lngLocus)
                    End If
                Next lngLocus
            End If
            Return mMaxNAlleles
        End Get
        Set(ByVal Value As Integer)
            mMaxNAlleles = Value
        End Set
    End Property

#End Region

#Region " Sample Sizes "

    Public Property SampleSizes() As Integer(,)
        Get
            SampleSizes = mSampleSizes
        End Get
        Set(ByVal Value As Integer(,))
            mSampleSizes = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the smallest sample size over all samples and loci. With blnIncludeZero False, zeros
    ''' are skipped. For example, sizes {0, 12, 8} give 0 when zeros are included and 8 when they
    ''' are not. If no size qualifies, the result stays at Integer.MaxValue.
    ''' </summary>
    Public Function SampleSizeMinimum(ByVal blnIncludeZero As Boolean) As Integer
        Dim lngSampleSize As Integer
        Dim i As Integer
        Dim lngLocus As Integer

        SampleSizeMinimum = Integer.MaxValue
        For i = 0 To NPops - 1
            For lngLocus = 0 To NLoci - 1
                lngSampleSize = SampleSizes(i, lngLocus)
                If blnIncludeZero = True Then
                    If lngSampleSize < SampleSizeMinimum Then
                        SampleSizeMinimum = lngSampleSize
                    End If
                End If
                If blnIncludeZero = False Then
                    If lngSampleSize > 0 And _
                       lngSampleSize < SampleSizeMinimum Then
                        SampleSizeMinimum = lngSampleSize
                    End If
                End If
            Next lngLocus
        Next i
    End Function
#End Region 'Sample Sizes

    ''' <summary>
    ''' Drops allele slots whose count summed over all samples is 0 and closes the gaps. The
    ''' remaining slots keep their order and their IDs.
    ''' </summary>
    Public Sub RemoveAllelesWithZeroCount()
        Dim lngLocus As Integer
        Dim lngAllele As Integer
        Dim lngPop As Integer
        Dim lngCount As Integer
        Dim lngNewAllele As Integer
        Dim lngNewMaxAlleles As Integer
        Dim blnRemove() As Boolean

        'for all loci in all pops, record the number of alleles.
        For lngLocus = 0 To NLoci - 1
            ' First pass: flag every slot whose total over all samples is zero. Second pass: pack
            ' the remaining slots to the front.
            ReDim blnRemove(NAlleles(lngLocus) - 1)
            For lngAllele = NAlleles(lngLocus) - 1 To 0 Step -1
                lngCount = 0
                For lngPop = 0 To NPops - 1
                    lngCount = lngCount + AlleleCounts(lngPop, lngLocus, lngAllele)
                Next lngPop
                If lngCount = 0 Then
                    blnRemove(lngAllele) = True
                End If
            Next lngAllele
            '   Shift over the alleles. When lngNewAllele = lngAllele,
            '   there is nothing to shift, so it is easy to avoid those cases.
            lngNewAllele = 0
            ' lngNewAllele is the next free position and never runs ahead of lngAllele. For
            ' example, slots with totals [5, 0, 3] move slot 2 to slot 1, and NAlleles becomes 2.
            For lngAllele = 0 To NAlleles(lngLocus) - 1
                If Not blnRemove(lngAllele) Then
                    If lngAllele <> lngNewAllele Then
                        AlleleIDs(lngLocus, lngNewAllele) = AlleleIDs(lngLocus, lngAllele)
                        For lngPop = 0 To NPops - 1
                            AlleleCounts(lngPop, lngLocus, lngNewAllele) = AlleleCounts(lngPop, lngLocus, lngAllele)
                            ' Zeroing the source slot keeps stale counts from staying behind in
                            ' slots beyond the new NAlleles.
                            AlleleCounts(lngPop, lngLocus, lngAllele) = 0
                        Next lngPop
                    End If
                    lngNewAllele = lngNewAllele + 1
                End If
            Next lngAllele
            NAlleles(lngLocus) = lngNewAllele
        Next lngLocus
        mblnCalculatedAlleleFrequencies = False

        lngNewMaxAlleles = 0
        For lngLocus = 0 To NLoci - 1
            If NAlleles(lngLocus) > lngNewMaxAlleles Then lngNewMaxAlleles = NAlleles(lngLocus)
        Next lngLocus
        ' The widest locus can shrink after zero slots are removed, so MaxNAlleles and the allele
        ' axis are reduced to match.
        If lngNewMaxAlleles <> MaxNAlleles Then
            MaxNAlleles = lngNewMaxAlleles
            ' Trims the allele dimension to the new widest locus.
            ReDim Preserve AlleleCounts(NPops - 1, NLoci - 1, lngNewMaxAlleles - 1)
            ReDim Preserve AlleleIDs(NLoci - 1, lngNewMaxAlleles - 1)
        End If
    End Sub

#Region " Calculated variables "

    ''' <summary>
    ''' Divides each count by the sample's size at that locus. For example, counts 3 and 7 with n =
    ''' 10 give 0.3 and 0.7. For a sample with size 0, the frequencies stay 0, but any positive
    ''' count there raises error 9999. The frequencies at each (sample, locus) must sum to within
    ''' 0.0001 of 1. For example, n = 12 with counts summing to 10 gives 0.833 and raises an error.
    ''' </summary>
    Private Sub CalculateAlleleFrequencies()
        Dim lngTotalFrequency As Double
        Dim intPop As Integer
        Dim lngLocus As Integer
        Dim lngAlleleFrequency As Double
        Dim lngAllele As Integer

        ReDim mAlleleFrequencies(NPops - 1, NLoci - 1, MaxNAlleles - 1)
        For intPop = 0 To NPops - 1
            For lngLocus = 0 To NLoci - 1
                lngTotalFrequency = 0
                If mSampleSizes(intPop, lngLocus) > 0 Then
                    For lngAllele = 0 To NAlleles(lngLocus) - 1
                        lngAlleleFrequency = mAlleleCounts(intPop, lngLocus, lngAllele) / mSampleSizes(intPop, lngLocus)
                        mAlleleFrequencies(intPop, lngLocus, lngAllele) = lngAlleleFrequency
                        lngTotalFrequency = lngTotalFrequency + lngAlleleFrequency
                    Next lngAllele
                Else
                    For lngAllele = 0 To NAlleles(lngLocus) - 1
                        If mAlleleCounts(intPop, lngLocus, lngAllele) > 0 Then
                            Err.Raise(9999)
                        End If
                    Next
                End If
                ' Empty samples sum to 0 and are exempt from the check. The tolerance allows for
                ' floating-point rounding.
                If lngTotalFrequency > 0 And lngTotalFrequency < 0.9999 Then
                    Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & _
                                      "Problem: Allele frequencies don't sum to 1.0.")
                End If
                If lngTotalFrequency > 0 And lngTotalFrequency > 1.0001 Then
                    Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & _
                                      "Problem: Allele frequencies don't sum to 1.0.")
                End If
            Next lngLocus
        Next intPop
        mblnCalculatedAlleleFrequencies = True
    End Sub

#End Region

#Region " Hexp "

    ''' <summary>
    ''' Returns 1 - Σp² for each (sample, locus), multiplied by n / (n - 1). For example, two
    ''' alleles at 0.5 with n = 10 give 0.5 × 10 / 9 = 0.556. A sample with no data gives 1 × 0 /
    ''' (-1) = 0, and n = 1 divides by zero. The allele loop reads mNAlleles directly, so it must
    ''' already be filled.
    ''' </summary>
    Public Function Hexp() As Double(,)
        Dim tmp(,) As Double
        Dim lngPop As Integer
        Dim lngLocus As Integer
        Dim lngAllele As Integer

        tmp = New Double(NPops - 1, NLoci - 1) {}
        For lngPop = 0 To NPops - 1
            For lngLocus = 0 To NLoci - 1
                tmp(lngPop, lngLocus) = 1
                For lngAllele = 0 To mNAlleles(lngLocus) - 1
                    tmp(lngPop, lngLocus) = tmp(lngPop, lngLocus) - System.Math.Pow(AlleleFrequencies(lngPop, lngLocus, lngAllele), 2)
                Next lngAllele
                tmp(lngPop, lngLocus) = tmp(lngPop, lngLocus) * (SampleSizes(lngPop, lngLocus) / (SampleSizes(lngPop, lngLocus) - 1))
            Next lngLocus
        Next lngPop

        Return tmp
    End Function

#End Region

    ''' <summary>
    ''' The same heterozygosity as Hexp, averaged over all NPops × NLoci cells. Empty cells are
    ''' included in the average and count as 0. Ds_Dornelor uses this value as H.
    ''' </summary>
    Public Function HexpGlobal() As Double
        Dim lngPop As Integer
        Dim lngLocus As Integer
        Dim lngAllele As Integer
        Dim tmp As Double
        Dim n1 As Integer

        For lngPop = 0 To NPops - 1
            For lngLocus = 0 To NLoci - 1
                tmp = 1
                For lngAllele = 0 To mNAlleles(lngLocus) - 1
                    tmp = tmp - System.Math.Pow(AlleleFrequencies(lngPop, lngLocus, lngAllele), 2)
                Next lngAllele
                tmp = tmp * ((SampleSizes(lngPop, lngLocus)) / (SampleSizes(lngPop, lngLocus) - 1))
                HexpGlobal = HexpGlobal + tmp
                n1 = n1 + 1
            Next lngLocus
        Next lngPop
        HexpGlobal = HexpGlobal / n1

    End Function

#Region " File access "

    ''' <summary>
    ''' Reads a baseline file made of blocks. Each block begins with a line starting with "#", whose
    ''' second token is the sample name, followed by one line per locus that holds the locus name
    ''' and whitespace-separated integers. Each integer is the count of one allele slot, so the
    ''' sample size at a locus is their sum. The number of integers per locus, read from the first
    ''' block, sets NAlleles for that locus, and every later block must match it. It returns True
    ''' only when the whole file has been read.
    ''' </summary>
    Public Function OpenSPAMBaseline(ByVal strPath As String) As Boolean
        Dim blnOK As Boolean
        Dim dlgContinue As DialogResult
        Dim blnDontReportLocusNameDiscrepancies As Boolean
        Dim strFile() As String
        Dim lngLine As Integer
        Dim strLocusNames() As String
        Dim lngLocus As Integer
        Dim lngSample As Integer
        Dim intNLoci As Integer
        Dim intNSamples As Integer
        Dim lngSampleSizesMax As Integer
        Dim lngSampleSizes() As Integer
        Dim strLine As String
        Dim intSampleEnd As Integer 'Inclusive.
        Dim lngAlleleData(,,) As Integer
        Dim lngN As Integer
        Dim intPopulation As Integer
        Dim NA(,) As Integer

        Dim strTemp1 As String
        Dim strTemp2 As String
        Dim strLocusName As String
        Dim strAllele As String

        mAlleleCountsToString = ""
        If strPath = "" Then
            ' When no path is given, the user picks a file. Cancelling ends the function with the
            ' default result False.
            Files_ReadArrayFromTextFileSelectedByUser("SPAM Files (*.*)|*.*", strPath, strFile, blnOK)
            If blnOK = False Then Exit Function
        End If

        If strPath <> "" AndAlso Not Files_ReadArrayFromFilePath(strPath, strFile) Then
            Return False
        End If

        Dim strSampleNames() As String
        Dim FileName As String
        FileName = Strings_FileNameFromPath(strPath)

        intSampleEnd = strFile.Length - 1
        'Trim out blanks on all lines.
        For lngLine = 0 To intSampleEnd
            ' Each line is trimmed, so that the "#" tests and the blank-line test below see the
            ' first real character.
            strFile(lngLine) = Trim(strFile(lngLine))
        Next lngLine
        'Check for Nexus first.
        If UCase(strFile(0)) = "#NEXUS" Then
            MsgBox(strPath & " appears to be a nexus file.")
            Return False
        End If

        'Count the number of Sample.
        For lngLine = 0 To intSampleEnd - 1
            ' The scan stops one line before the end, so a "#" on the last line is not counted as
            ' a sample.
            If Left(strFile(lngLine), 1) = "#" Then
                intNSamples = intNSamples + 1
            End If
        Next

        'Set up an array for names of the Sample.
        ReDim strSampleNames(intNSamples - 1)
        If intNSamples = 0 Then
            MsgBox("No populations were found.")
            Return False
        End If

        'Store the Sample names.
        For lngLine = 0 To intSampleEnd - 1
            If Left(strFile(lngLine), 1) = "#" Then
                strLine = strFile(lngLine)
                Strings_GetNextString(strLine, strTemp1, "SPACE", "TAB", "", "", "", "")
                Strings_GetNextString(strLine, strTemp2, "SPACE", "TAB", "", "", "", "")
                strSampleNames(lngSample) = strTemp2
                lngSample = lngSample + 1
            End If
        Next

        ' Count the number of loci.
        For lngLine = 1 To intSampleEnd
            strLine = strFile(lngLine)
            If Left(strLine, 1) <> "#" And strLine <> "" Then
                intNLoci = intNLoci + 1
                Strings_GetNextString(strLine, strLocusName, "SPACE", "TAB", "", "", "", "")
                ReDim Preserve strLocusNames(intNLoci - 1)
                strLocusNames(intNLoci - 1) = strLocusName
            End If
            If Left(strLine, 1) = "#" Then Exit For
        Next

        If intNLoci = 0 Then
            MsgBox("No loci were found.")
            Return False
        Else 'There are some loci.
            'Set up the array of sample sizes. Need to do in a ReDim because each locus has a different sample size.
            ReDim lngSampleSizes(intNLoci - 1)

            'Read the number of individuals with data at each locus.
            lngLine = 0
            For lngLocus = 0 To intNLoci - 1
                lngLine = lngLine + 1
                strLine = strFile(lngLine)
                ' advance past the name of each loci
                Strings_GetNextString(strLine, strLocusName, "SPACE", "TAB", "", "", "", "")
                Do
                    Strings_GetNextString(strLine, strAllele, "SPACE", "TAB", "", "", "", "")
                    lngSampleSizes(lngLocus) = lngSampleSizes(lngLocus) + 1
                Loop Until strLine = ""
            Next

            'Get the max number of individuals.
            For lngLocus = 0 To intNLoci - 1
                If lngSampleSizes(lngLocus) > lngSampleSizesMax Then
                    lngSampleSizesMax = lngSampleSizes(lngLocus)
                End If
            Next

            ' The allele axis is sized to the locus with the most slots.
            ReDim lngAlleleData(intNSamples - 1, intNLoci - 1, lngSampleSizesMax - 1)
            ReDim NA(intNSamples - 1, intNLoci - 1)
            lngLine = 0
            For intPopulation = 0 To intNSamples - 1
                For lngLocus = 0 To intNLoci - 1
                    lngLine = lngLine + 1
                    strLine = strFile(lngLine)
                    ' advance past the name of each loci
                    Strings_GetNextString(strLine, strLocusName, "SPACE", "TAB", "", "", "", "")
                    ' The mismatch prompt appears at most once. After the first answer of Yes,
                    ' later mismatches are accepted silently. No ends the function with False.
                    If strLocusName <> strLocusNames(lngLocus) AndAlso Not blnDontReportLocusNameDiscrepancies Then
                        dlgContinue = MessageBox.Show("The locus names in " & strSampleNames(intPopulation) & " do not " & _
                            "seem to be in order. Locus " & strLocusName & " was found when " & strLocusNames(lngLocus) & " was " & _
                            "expected." & vbCrLf & vbCrLf & "Should this program assume these (and all subsequent" + _
                            " mismatches) are the same loci and continue?", "Problem reading SPAM baseline", MessageBoxButtons.YesNo, _
                            MessageBoxIcon.Question)
                        blnDontReportLocusNameDiscrepancies = True
                        If dlgContinue = DialogResult.No Then
                            Exit Function
                        End If
                    End If
                    For lngN = 0 To lngSampleSizes(lngLocus) - 1
                        Strings_GetNextString(strLine, strAllele, "SPACE", "TAB", "", "", "", "")
                        ' The line ran out of tokens before the expected count was reached, so the
                        ' sample has too few values at this locus.
                        If lngN < lngSampleSizes(lngLocus) - 1 And strLine = "" Then
                            MsgBox("There doesn't seem to be enough data in sample & " & _
                                   strSampleNames(intPopulation) & " at locus " & _
                                   strLocusNames(lngLocus) & ".")
                            Exit Function
                        End If

                        ' CLng raises for a token that is not numeric. The value becomes the count
                        ' of slot lngN.
                        lngAlleleData(intPopulation, lngLocus, lngN) = CLng(strAllele)
                        NA(intPopulation, lngLocus) = NA(intPopulation, lngLocus) + CLng(strAllele)
                    Next
                    ' Tokens left over after the expected count mean the sample has more values
                    ' than the first block set for this locus.
                    If strLine <> "" Then
                        MsgBox("There seems to be extra data in sample & " & strSampleNames(intPopulation) & _
                            " at locus " & strLocusNames(lngLocus) & ".")
                        Exit Function
                    End If
                Next lngLocus
                lngLine = lngLine + 1
            Next intPopulation
        End If

        ' The object's state is replaced only here, after the whole file has parsed, so an early
        ' exit leaves the previous data in place.
        With Me
            .mID = FileName
            .mPopIDs = strSampleNames
            .mNPops = intNSamples
            .mNLoci = intNLoci
            .mLocusIDs = strLocusNames
            .mSampleSizes = NA
            .mAlleleCounts = lngAlleleData
            .mMaxNAlleles = lngSampleSizesMax
            .mNAlleles = lngSampleSizes
            .mPath = strPath
            .mDataMissing = Nothing
            ' SortAlleleIDs reads AlleleIDs, which fills IDs 1..n per locus, as none are stored.
            .mAlleleIDs = Nothing
            .SortAlleleIDs()
        End With
        Return True
    End Function


    ''' <summary>
    ''' Delegates parsing to CGENEPOPGenotypes and copies its arrays and counts only when the read
    ''' succeeds. Unlike the SPAM loader, it does not reorder slots by ID afterwards.
    ''' </summary>
    Public Function OpenGENEPOPFile(Optional ByVal strPath As String = "") As Boolean
        Dim blnOK As Boolean
        Dim objGEN As New CGENEPOPGenotypes

        blnOK = objGEN.ReadGENEPOPFile(strPath)

        If blnOK Then
            With Me
                .mID = objGEN.ID
                .mNLoci = objGEN.NLoci
                .mLocusIDs = objGEN.LocusIDs
                .mNPops = objGEN.NPops
                .mPopIDs = objGEN.PopIDs
                .mNAlleles = objGEN.NAlleles
                .mAlleleCounts = objGEN.AlleleCounts
                .mAlleleFrequencies = objGEN.AlleleFrequencies
                .mAlleleIDs = objGEN.AlleleIDs
                .mMaxNAlleles = objGEN.MaxNAlleles
                .mSampleSizes = objGEN.SampleSizes
                .mPath = strPath
                .mDataMissing = Nothing
            End With
        End If

        Return blnOK
    End Function

#End Region 'File Access


    ''' <summary>
    ''' Reads NAlleles and AlleleIDs through their properties, so any missing array is built first.
    ''' The integer sort runs only when every ID in use passes IsNumeric.
    ''' </summary>
    Public Sub SortAlleleIDs()
        Dim lngAllele As Integer
        Dim blnIsNumeric As Boolean

        Dim lngLocus As Integer
        Dim intNLoci As Integer
        Dim NA() As Integer
        Dim IDs(,) As Integer

        intNLoci = mNLoci
        NA = NAlleles
        IDs = AlleleIDs
        blnIsNumeric = True

        For lngLocus = 0 To intNLoci - 1
            For lngAllele = 0 To NA(lngLocus) - 1
                If IsNumeric(IDs(lngLocus, lngAllele)) = False Then
                    blnIsNumeric = False
                    Exit For
                End If
            Next lngAllele
            ' The inner Exit For leaves only the allele loop, so the flag is checked again here to
            ' stop the locus loop.
            If blnIsNumeric = False Then Exit For
        Next lngLocus
        If blnIsNumeric = True Then SortAlleleIDsIntegers()

    End Sub


    ''' <summary>
    ''' Reorders the slots of each locus by allele ID and moves each slot's counts in every sample
    ''' along with its ID. SIs starts as 0..n-1 and, after the parallel sort, records the original
    ''' slot for each new position. For example, if IDs [104, 100, 102] come back as [100, 102,
    ''' 104], SIs becomes [1, 2, 0], and new slot 0 takes its counts from old slot 1.
    ''' </summary>
    Private Sub SortAlleleIDsIntegers()
        Dim lngLocus As Integer
        Dim lngNewAllele As Integer
        Dim lngAllele As Integer
        Dim SIs() As Integer
        Dim IAlleleID() As Integer
        Dim lngPop As Integer
        Dim tmpAlleleIDs(,) As Integer
        Dim tmpAlleleCounts(,,) As Integer

        ' The results are built in new arrays, so reading old positions is never disturbed by
        ' writes already made for this locus.
        ReDim tmpAlleleIDs(NLoci - 1, MaxNAlleles - 1)
        ReDim tmpAlleleCounts(NPops - 1, NLoci - 1, MaxNAlleles - 1)

        'Sort the allele IDs of each locus, keeping track of the original positions
        'so that the allele counts can be moved along with them.
        For lngLocus = 0 To NLoci - 1
            ReDim SIs(NAlleles(lngLocus) - 1)
            ReDim IAlleleID(NAlleles(lngLocus) - 1)
            For lngAllele = 0 To NAlleles(lngLocus) - 1
                IAlleleID(lngAllele) = AlleleIDs(lngLocus, lngAllele)
                SIs(lngAllele) = lngAllele
            Next lngAllele
            ParallelBubbleSort(SIs, IAlleleID)
            For lngAllele = 0 To NAlleles(lngLocus) - 1
                tmpAlleleIDs(lngLocus, lngAllele) = IAlleleID(lngAllele)
            Next lngAllele
            For lngAllele = 0 To NAlleles(lngLocus) - 1
                For lngPop = 0 To NPops - 1
                    lngNewAllele = SIs(lngAllele)
                    tmpAlleleCounts(lngPop, lngLocus, lngAllele) = AlleleCounts(lngPop, lngLocus, lngNewAllele)
                Next lngPop
            Next lngAllele
        Next lngLocus

        ' Both caches depend on slot order, so both are marked stale.
        AlleleCounts = tmpAlleleCounts
        AlleleIDs = tmpAlleleIDs
        mblnCalculatedAlleleFrequencies = False
        mblnCalculatedAlleleCountsGlobal = False

    End Sub

    Private Sub SortAlleleIDsStrings()

    End Sub


#Region " Alt AllelicRichness "


    ''' <summary>
    ''' Computes rarefied allelic richness analytically. For each sample, locus and allele, Nu is
    ''' the probability that NGenes drawn without replacement from the sample's Ni gene copies
    ''' include none of the NAi copies of that allele. NaPop sums 1 - Nu over the alleles, which
    ''' gives the expected number of distinct alleles. NuPop sums (1 - Nu) times the product of Nu
    ''' over all other samples, which gives the expected number of alleles seen only in this sample.
    ''' </summary>
    Public Sub AllelicRichnessSamples_Analytical(ByVal NGenes As Integer, ByRef NaPop(,) As Double, ByRef NuPop(,) As Double, _
                                                AcceptLargeN As Boolean)

        Dim CurrentLocus As Integer
        Dim CurrentAllele As Integer
        Dim CurrentPopulation As Integer
        Dim Ni As Integer 'Sample size (number of genes in sample i)
        Dim NAi As Integer
        Dim NuProduct As Double
        Dim UnsampledPop As Integer
        Dim thetaC As Integer
        ReDim NaPop(NPops - 1, NLoci - 1)
        ReDim NuPop(NPops - 1, NLoci - 1)

        Dim Nu(,,) As Double

        ReDim Nu(NPops - 1, NLoci - 1, MaxNAlleles - 1)

        'Loop over all loci.
        For CurrentLocus = 0 To NLoci - 1
            'Loop over all alleles.
            For CurrentAllele = 0 To NAlleles(CurrentLocus) - 1
                'Loop over all samples.
                For CurrentPopulation = 0 To NPops - 1
                    'For semantic and debugging clarity:
                    Ni = SampleSizes(CurrentPopulation, CurrentLocus)
                    NAi = AlleleCounts(CurrentPopulation, CurrentLocus, CurrentAllele)

                    'Make sure you won't be trying to sample more genes than are in the sample.
                    If NGenes > Ni Then
                        ' When NGenes exceeds the sample size, AcceptLargeN treats the whole
                        ' sample as drawn. An allele that is present is then certainly seen (Nu =
                        ' 0), and one that is absent is certainly missed (Nu = 1). Without
                        ' AcceptLargeN, error 1001 is raised.
                        If AcceptLargeN Then
                            If NAi > 0 Then Nu(CurrentPopulation, CurrentLocus, CurrentAllele) = 0.0
                            If NAi = 0 Then Nu(CurrentPopulation, CurrentLocus, CurrentAllele) = 1.0

                        Else
                            Err.Raise(1001, , "Trying to rarefact a sample of size " & NGenes &
                                           " from a sample that has " & Ni & " genes it it.")
                        End If
                    ElseIf Ni - NAi < NGenes Then
                        ' Fewer than NGenes copies of other alleles exist, so a draw of NGenes
                        ' copies cannot avoid this allele.
                        Nu(CurrentPopulation, CurrentLocus, CurrentAllele) = 0.0
                    Else : Nu(CurrentPopulation, CurrentLocus, CurrentAllele) = 1.0
                        ' Product of the probabilities that each successive draw misses the
                        ' allele. For example, Ni = 10, NAi = 2 and NGenes = 3 give
                        ' (8/10)(7/9)(6/8) = 0.467.
                        For thetaC = 0 To NGenes - 1
                            Nu(CurrentPopulation, CurrentLocus, CurrentAllele) =
                                Nu(CurrentPopulation, CurrentLocus, CurrentAllele) * ((Ni - NAi - thetaC) / (Ni - thetaC))
                        Next thetaC
                    End If

                    'End of loop over all samples.
                Next CurrentPopulation
            Next CurrentAllele
        Next CurrentLocus

        'Having calculated the probability of a missing allele for every sample, allele, and locus
        'combination: Calculate the sum across samples, l, and alleles, x, of (1-Vlx).
        For CurrentPopulation = 0 To NPops - 1
            'Loop over all loci.
            For CurrentLocus = 0 To NLoci - 1
                'Loop over all alleles.
                For CurrentAllele = 0 To NAlleles(CurrentLocus) - 1
                    NaPop(CurrentPopulation, CurrentLocus) =
                        NaPop(CurrentPopulation, CurrentLocus) + (1.0 - Nu(CurrentPopulation, CurrentLocus, CurrentAllele))
                Next CurrentAllele
            Next CurrentLocus
        Next CurrentPopulation

        'Loop over all samples.
        For CurrentPopulation = 0 To NPops - 1
            'Loop over all loci.
            For CurrentLocus = 0 To NLoci - 1
                'Loop over all alleles.
                For CurrentAllele = 0 To NAlleles(CurrentLocus) - 1
                    NuProduct = 1.0
                    'Loop over all the other pops (u) in the numerator product.
                    For UnsampledPop = 0 To NPops - 1
                        ' The allele is private to this sample when it is seen here and missed in
                        ' every other sample. Nu values are independent across samples, so those
                        ' probabilities multiply.
                        If UnsampledPop <> CurrentPopulation Then NuProduct = NuProduct *
                            Nu(UnsampledPop, CurrentLocus, CurrentAllele)
                    Next UnsampledPop
                    NuPop(CurrentPopulation, CurrentLocus) = NuPop(CurrentPopulation, CurrentLocus) +
                                                (1.0 - Nu(CurrentPopulation, CurrentLocus, CurrentAllele)) * NuProduct
                Next CurrentAllele
            Next CurrentLocus
        Next CurrentPopulation

    End Sub

#End Region

#Region " Alternative allelic richness simulation "

    ''' <summary>
    ''' Estimates the mean number of distinct alleles in a subsample of NGenes. It draws 1000
    ''' subsamples per sample and locus, and NaPop ends as that mean; NuPop ends as the mean number
    ''' of those alleles drawn in no other sample's subsample of the same round.
    ''' </summary>
    Public Sub AllelicRichnessSamples_Simulate( _
                                            ByVal NGenes As Integer, _
                                            ByRef NaPop(,) As Double, _
                                            ByRef NuPop(,) As Double)
        Dim a As Object
        Dim sampled(,,) As Boolean
        Dim i As Integer
        Dim Pop As Object
        Dim Locus As Object
        Dim pobs() As Integer
        Dim ain() As Integer
        Dim u As Integer
        Dim blnPrivate As Boolean

        ReDim sampled(NPops - 1, NLoci - 1, MaxNAlleles - 1)
        ReDim NaPop(NPops - 1, NLoci - 1)
        ReDim NuPop(NPops - 1, NLoci - 1)

        Dim nperm As Integer = 1000

        For i = 1 To nperm
            ' Reallocating clears every flag, so each round records only what was drawn in that
            ' round.
            ReDim sampled(NPops - 1, NLoci - 1, MaxNAlleles - 1)
            For Pop = 0 To NPops - 1
                For Locus = 0 To NLoci - 1
                    ReDim pobs(NAlleles(Locus) - 1)
                    For a = 0 To NAlleles(Locus) - 1
                        pobs(a) = AlleleCounts(Pop, Locus, a)
                    Next
                    ' Draws NGenes gene copies from this sample's counts. Any slot drawn at least
                    ' once counts as seen.
                    ain = SampleWithoutReplacement(NGenes, pobs)
                    For a = 0 To NAlleles(Locus) - 1
                        If ain(a) > 0 Then
                            sampled(Pop, Locus, a) = True
                        End If
                    Next
                Next Locus
            Next Pop
            'Record the number of sampled alleles
            For Pop = 0 To NPops - 1
                For Locus = 0 To NLoci - 1
                    For a = 0 To NAlleles(Locus) - 1
                        If sampled(Pop, Locus, a) Then NaPop(Pop, Locus) = NaPop(Pop, Locus) + 1
                        ' The allele starts as private if this sample drew it and loses that
                        ' status if any other sample drew it in the same round. For example, an
                        ' allele drawn only in sample 2 adds 1 to NuPop(2, locus).
                        blnPrivate = sampled(Pop, Locus, a)
                        For u = 0 To NPops - 1
                            If u <> Pop And sampled(u, Locus, a) Then blnPrivate = False
                        Next u
                        If blnPrivate Then NuPop(Pop, Locus) = NuPop(Pop, Locus) + 1
                    Next a
                Next Locus
            Next Pop
        Next i
        'Divide accumulating totals by the number of permutations to finish the average
        For Pop = 0 To NPops - 1
            For Locus = 0 To NLoci - 1
                ' Dividing the totals by the number of rounds turns them into means for each
                ' round.
                NaPop(Pop, Locus) = NaPop(Pop, Locus) / nperm
                NuPop(Pop, Locus) = NuPop(Pop, Locus) / nperm
            Next
        Next

    End Sub

#End Region

#Region " Sample without replacement "

    ''' <summary>
    ''' Draws Ns items one at a time without replacement from an urn in which slot i holds f(i)
    ''' items, and returns how many items were taken from each slot. Each draw picks a position ss
    ''' from 1 to the current total and walks the cumulative counts to find its slot. For example, f
    ''' = [2, 0, 3] and ss = 4 give cumulative totals 2, 2, 5, so slot 2 is chosen and the remaining
    ''' counts become [2, 0, 2].
    ''' </summary>
    Public Function SampleWithoutReplacement(ByVal Ns As Integer, ByVal f() As Integer) As Integer()
        Dim a() As Integer
        Dim j As Integer
        Dim so_far As Integer
        Dim s As Integer
        Dim ss As Integer
        Dim r() As Integer
        Dim i As Integer
        Dim n As Integer

        n = f.Length
        ReDim a(n - 1)
        ReDim r(n - 1)
        For i = 0 To n - 1
            s = s + f(i)
            ' The draws decrement the working copy a, so the caller's array f is left unchanged.
            a(i) = f(i)
        Next i
        For j = 1 To Ns
            ss = RandomInteger(1, s)
            so_far = 0
            For i = 0 To n - 1
                so_far = so_far + a(i)
                ' A slot with no items left never raises the cumulative total, so it can never be
                ' chosen.
                If so_far >= ss Then
                    s = s - 1
                    a(i) = a(i) - 1
                    r(i) = r(i) + 1
                    Exit For
                End If
            Next i
        Next j
        SampleWithoutReplacement = r
    End Function

#End Region

    ''' <summary>
    ''' Picks a slot with probability equal to its count divided by the sample size, by finding
    ''' where a random position from 1 to the sample size falls in the cumulative counts. For
    ''' example, counts [3, 7] with a position of 4 give slot 1. If the counts sum to less than the
    ''' sample size, a high position is never reached and error 9999 is raised.
    ''' </summary>
    Public Function RandomlySelectAllele(ByVal pop As Integer, ByVal locus As Integer) As Integer
        'Randomly selects the allele from pop/locus combination.
        Dim CurrentAllele As Integer
        Dim lngCumFreq As Integer
        Dim lngRandomFreq As Integer

        lngRandomFreq = RandomInteger(1, SampleSizes(pop, locus))

        lngCumFreq = 0
        For CurrentAllele = 0 To NAlleles(locus) - 1
            lngCumFreq = lngCumFreq + AlleleCounts(pop, locus, CurrentAllele)
            If lngCumFreq >= lngRandomFreq Then
                Return CurrentAllele
            End If
        Next CurrentAllele
        Err.Raise(9999)
    End Function

    'Returns the number of alleles in each pop at each locus
    Public Function NumberAllelesInSamples() As Integer(,)
        ' Counts the slots with a positive count in each sample at each locus. This is the
        ' observed allelic richness, without rarefaction.
        Dim lngLocus As Integer
        Dim lngAllele As Integer
        Dim i As Integer
        Dim tmp(,) As Integer

        ReDim tmp(NPops - 1, NLoci - 1)
        'for all loci in all samples, record the number of alleles.
        For i = 0 To NPops - 1
            For lngLocus = 0 To NLoci - 1
                For lngAllele = 0 To NAlleles(lngLocus) - 1
                    If AlleleCounts(i, lngLocus, lngAllele) > 0 Then
                        tmp(i, lngLocus) = tmp(i, lngLocus) + 1
                    End If
                Next lngAllele
            Next lngLocus
        Next i

        Return tmp

    End Function

    '/////////////////////////////////////////////////////////////////////////////////////////////////////
    'Returns the number of alleles in each taxon at each locus
    Public Function NumberAllelesInTaxa() As Integer(,,)
        ' For each hierarchy level, marks which alleles occur in any sample inside each taxon,
        ' then counts the marked alleles per (level, taxon, locus). The count is a union, not a
        ' sum. For example, two samples in one taxon that hold {A, B} and {B, C} give 3.
        Dim tmp(,,) As Integer
        Dim HBool(,,,) As Boolean

        Dim CurrentLocus As Integer
        Dim CurrentAllele As Integer
        Dim CurrentPopulation As Integer
        Dim RequestedLevel As Integer
        Dim CurrentTaxon As Integer

        If Me.HierarchyPresent = False Then
            Err.Raise(9999)
        End If

        If Me.Hierarchy Is Nothing Then
            Err.Raise(9999)
        End If

        With Me.Hierarchy
            ' Both arrays size the taxon axis by the number of samples, so the taxon indexes
            ' returned by Containers must stay below NPops.
            ReDim HBool(.NLevels - 1, NPops - 1, mNLoci - 1, MaxNAlleles - 1)
            ReDim tmp(.NLevels - 1, mNPops - 1, mNLoci - 1)

            For CurrentPopulation = 0 To NPops - 1
                For CurrentLocus = 0 To mNLoci - 1
                    For CurrentAllele = 0 To NAlleles(CurrentLocus) - 1
                        If AlleleCounts(CurrentPopulation, CurrentLocus, CurrentAllele) > 0 Then
                            For RequestedLevel = 0 To (.NLevels - 1)
                                ' Containers(0, sample, level) gives the taxon that holds the
                                ' sample at that level.
                                CurrentTaxon = .Containers(0, CurrentPopulation, RequestedLevel)
                                HBool(RequestedLevel, CurrentTaxon, CurrentLocus, CurrentAllele) = True
                            Next RequestedLevel
                        End If
                    Next CurrentAllele
                Next CurrentLocus
            Next CurrentPopulation
            For RequestedLevel = 0 To (.NLevels - 1)
                For CurrentTaxon = 0 To (.NTaxaInLevel(RequestedLevel) - 1)
                    For CurrentLocus = 0 To (NLoci - 1)
                        For CurrentAllele = 0 To (NAlleles(CurrentLocus) - 1)
                            If HBool(RequestedLevel, CurrentTaxon, CurrentLocus, CurrentAllele) Then
                                tmp(RequestedLevel, CurrentTaxon, CurrentLocus) = _
                                    tmp(RequestedLevel, CurrentTaxon, CurrentLocus) + 1
                            End If
                        Next CurrentAllele
                    Next CurrentLocus
                Next CurrentTaxon
            Next RequestedLevel
        End With

        Return tmp

    End Function


End Class
