''' <summary>
''' Checks the allele-count classes: one simulated sample, and many samples loaded from GENEPOP or
''' SPAM text written to temporary files. The Genepop and Spam helpers each return a freshly loaded
''' object and fail the test at once if the open returns False. Tests that draw random numbers first
''' reseed the shared RandomNumbers.objRandom, so their results repeat from run to run. The Job
''' tests cover ordinary loading, queries, edits, statistics and random draws. The tests after them
''' pin down edge cases: trailing lines, a second file read into the same object, and frequencies
''' refreshed after edits.
''' </summary>
Public Class AlleleCountsTests

    ''' <summary>
    ''' Two loci in two samples of three diploids each, so every sample has 6 genes per locus. At L1
    ''' the first sample holds allele 01 five times and 02 once, and the second holds 02 and 03
    ''' three times each. At L2 both samples hold 01 and 02 three times each. The asserts below are
    ''' traced from these counts.
    ''' </summary>
    Public Const GenepopFile As String =
        "Title line" & vbLf & "L1, L2" & vbLf &
        "POP" & vbLf & "a1, 0101 0102" & vbLf & "a2, 0102 0202" & vbLf & "a3, 0101 0101" & vbLf &
        "POP" & vbLf & "b1, 0203 0202" & vbLf & "b2, 0303 0102" & vbLf & "b3, 0202 0101" & vbLf

    ''' <summary>
    ''' The open must succeed here, so a later assert never fails only because the file was not
    ''' read.
    ''' </summary>
    Private Shared Function Genepop() As AlleleCountsInSamples
        Dim d As New AlleleCountsInSamples
        Assert.True(d.OpenGENEPOPFile(TempFile(GenepopFile)))
        Return d
    End Function

    ''' <summary>
    ''' Like Genepop, but it takes the SPAM text, so each test can state its own counts.
    ''' </summary>
    Private Shared Function Spam(ByVal text As String) As AlleleCountsInSamples
        Dim d As New AlleleCountsInSamples
        Assert.True(d.OpenSPAMBaseline(TempFile(text)))
        Return d
    End Function

    ' ---- Jobs ----

    <Fact>
    Public Sub Job1_SampleSimulatesAlleleCounts()
        ' A fixed seed makes the broken-stick draws repeatable.
        RandomNumbers.objRandom = New Random(1)
        Dim s As New AlleleCountsInSample
        ' The asserts show the layout of the arguments: 2 loci with 1000 and 500 genes, holding 2
        ' and 3 alleles.
        s.SampleAllelesFromBrokenStickFrequencies(2, {1000, 500}, {2, 3})
        Assert.Equal({2, 3}, s.NAlleles)
        Assert.Equal(3, s.MaxNAlleles)
        Assert.Equal(1000, s.AlleleCounts(0, 0) + s.AlleleCounts(0, 1))
        Assert.Equal(500, s.AlleleCounts(1, 0) + s.AlleleCounts(1, 1) + s.AlleleCounts(1, 2))
        ' Each frequency is the allele's count divided by its locus' sample size, here 500.
        Assert.Equal(s.AlleleCounts(1, 1) / 500, s.AlleleFrequencies(1, 1), 9)
    End Sub

    <Fact>
    Public Sub Job2_LoadQueryAndPrint()
        Dim g As AlleleCountsInSamples = Genepop()
        ' L1 has codes 01, 02 and 03, and L2 has only 01 and 02.
        Assert.Equal({3, 2}, g.NAlleles)
        ' The global counts sum over both samples: allele 01 at L1 is 5 in the first sample plus 0
        ' in the second.
        Assert.Equal(5, g.AlleleCountsGlobal(0, 0))
        Assert.Equal(4, g.AlleleCountsGlobal(0, 1))
        Assert.Equal(3, g.AlleleCountsGlobal(0, 2))
        ' Each entry counts the distinct alleles present in a sample at a locus; every sample
        ' happens to hold two.
        Assert.Equal(New Integer(,) {{2, 2}, {2, 2}}, g.NumberAllelesInSamples())
        ' Each row is labelled with the sample's ID, taken from its first individual. The counts
        ' are the L1 row: 5, 1, 0 and then 0, 3, 3.
        Assert.Contains("a1         5     1     0" & Environment.NewLine & "b1         0     3     3", g.AlleleCountsToString())
        ' Unlike the counts table, this table uses tabs and vbCrLf. Every entry is 6, from 3
        ' diploids per sample.
        Assert.Equal(vbTab & "L1" & vbTab & "L2" & vbCrLf & "a1         6" & vbTab & "     6" & vbCrLf &
                     "b1         6" & vbTab & "     6", g.SampleSizesToString())

        ' In SPAM text, a "#" line opens a sample, and each following line is a locus ID and then
        ' one count per allele. Sample A's L2 is "0 0", so its size is 0 and it counts as missing.
        Dim s As AlleleCountsInSamples = Spam("# A" & vbLf & "L1 3 4" & vbLf & "L2 0 0" & vbLf &
                                              "# B" & vbLf & "L1 1 0" & vbLf & "L2 2 5")
        Assert.Equal({"A", "B"}, s.PopIDs)
        Assert.Equal({"L1", "L2"}, s.LocusIDs)
        ' Each size is the sum of the counts on its line, for example 3 + 4 = 7 for A at L1.
        Assert.Equal(New Integer(,) {{7, 0}, {1, 7}}, s.SampleSizes)
        Assert.Equal(New Boolean(,) {{False, True}, {False, False}}, s.DataMissing)
        ' With True the empty A/L2 entry is included and the minimum is 0. With False it is
        ' skipped, and the smallest size left is B's 1 at L1.
        Assert.Equal(0, s.SampleSizeMinimum(True))
        Assert.Equal(1, s.SampleSizeMinimum(False))
    End Sub

    <Fact>
    Public Sub Job3_EditCounts()
        Dim d As AlleleCountsInSamples = Spam("# A" & vbLf & "L1 3 1" & vbLf & "# B" & vbLf & "L1 2 2")
        ' SPAM alleles get IDs 1 and 2, so "0" is unknown. With the default flag it is added, and
        ' its new index, 2, is returned.
        Assert.Equal(2, d.AlleleNumber(0, "0"))
        ' With False an unknown ID is not added, and -1 comes back instead.
        Assert.Equal(-1, d.AlleleNumber(0, "9", False))
        d.AddAllele(0, 0, "0")
        d.AddAllele(0, 0, "0")
        ' Sorting moves each count along with its ID. A's counts {3, 1, 2} become {2, 3, 1}, and
        ' B's {2, 2, 0} become {0, 2, 2}. "9" never became a column.
        d.SortAlleleIDs()
        Assert.Equal(New Integer(,) {{0, 1, 2}}, d.AlleleIDs)
        Assert.Equal(New Integer(,,) {{{2, 3, 1}}, {{0, 2, 2}}}, d.AlleleCounts)
        ' A's size went from 3 + 1 = 4 to 6, after two copies of "0" were added.
        Assert.Equal(6, d.SampleSizes(0, 0))
    End Sub

    <Fact>
    Public Sub Job4_StatisticsOfGenepopFile()
        Dim d As AlleleCountsInSamples = Genepop()
        ' With only two samples, the overall theta equals the single pairwise value.
        Assert.Equal(0.247059, d.ThetaWC(), 6)
        Assert.Equal(0.247059, d.ThetaWCPairwise()(0, 1), 6)
        ' This value is -ln(Jxy / sqrt(Jx Jy)). Jxy = (1/12 + 1/2) / 2 = 0.2917. Jx and Jy are 1
        ' minus each sample's mean Hexp, 0.5333 and 0.4. That gives -ln(0.2917 / 0.4619) = 0.4597.
        Assert.Equal(0.4597, d.Ds()(1, 0), 4)
        Assert.Equal(0.4022, d.Ds_Dornelor()(0, 1), 4)
        Dim h(,) As Double = d.Hexp()
        ' Hexp is unbiased, using n / (n - 1). For the first sample at L1 that is (1 - 26/36) *
        ' 6/5 = 0.3333. Every other cell has a 3:3 split, which gives 0.5 * 6/5 = 0.6.
        Assert.Equal(0.3333, h(0, 0), 4)
        Assert.Equal(0.6, h(0, 1), 4)
        Assert.Equal(0.6, h(1, 0), 4)
        Assert.Equal(0.6, h(1, 1), 4)
        ' The global value is the mean of the four cells: (0.3333 + 3 * 0.6) / 4.
        Assert.Equal(0.5333, d.HexpGlobal(), 4)
    End Sub

    ''' <summary>
    ''' A holds 2 copies of allele 0 and 8 of allele 1. B is fixed for allele 1 with 10 copies.
    ''' </summary>
    Private Const RichnessFile As String = "# A" & vbLf & "L1 2 8" & vbLf & "# B" & vbLf & "L1 0 10"

    <Fact>
    Public Sub Job5_AllelicRichness()
        ' A: 1 + P(allele 0 among 3 of 10 drawn) = 1 + (1 - 8/10 * 7/9 * 6/8) = 1.5333; B: 1.
        Dim d As AlleleCountsInSamples = Spam(RichnessFile)
        ' Both arrays are passed in empty and come back filled by the richness methods.
        Dim na(,) As Double = Nothing, nu(,) As Double = Nothing
        d.AllelicRichnessSamples_Analytical(3, na, nu, False)
        Assert.Equal(1.5333, na(0, 0), 4)
        Assert.Equal(1.0, na(1, 0), 4)
        Assert.Equal(0.5333, nu(0, 0), 4)
        Assert.Equal(0.0, nu(1, 0), 4)
        ' The simulated estimates are checked within 0.05 of the analytical values. The
        ' monomorphic B must still come out exactly 1 and 0.
        RandomNumbers.objRandom = New Random(5)
        d.AllelicRichnessSamples_Simulate(3, na, nu)
        Assert.InRange(na(0, 0), 1.5333 - 0.05, 1.5333 + 0.05)
        Assert.Equal(1.0, na(1, 0), 6)
        ' Allele 0 is found only in A, so NuPop(A) = P(it is drawn) = 0.5333; B has none private.
        Assert.InRange(nu(0, 0), 0.5333 - 0.05, 0.5333 + 0.05)
        Assert.Equal(0.0, nu(1, 0), 6)
    End Sub

    <Fact>
    Public Sub Job6_RandomDrawsAndTaxa()
        ' The seed fixes the 2000 draws. With p = 0.2 their standard error is about 0.009, so 0.03
        ' is over three errors wide.
        RandomNumbers.objRandom = New Random(6)
        Dim d As AlleleCountsInSamples = Spam(RichnessFile)
        Dim n0 As Integer
        For i As Integer = 1 To 2000
            If d.RandomlySelectAllele(0, 0) = 0 Then n0 += 1
        Next
        Assert.InRange(n0 / 2000, 0.2 - 0.03, 0.2 + 0.03)
        ' Asking for all 5 items gives back the counts themselves.
        Assert.Equal({2, 3}, d.SampleWithoutReplacement(5, {2, 3}))
        ' Drawing 3 of {1, 0, 9} must total 3. The empty class stays 0, and the class holding one
        ' item can give at most 1.
        Dim r() As Integer = d.SampleWithoutReplacement(3, {1, 0, 9})
        Assert.Equal(3, r.Sum())
        Assert.Equal(0, r(1))
        Assert.InRange(r(0), 0, 1)

        Dim g As AlleleCountsInSamples = Genepop()
        Dim hier As New Hierarchy
        ' The hierarchy file puts samples a1 and b1 in the same region R.
        Assert.True(hier.OpenHierarchyFile(g.PopIDs, TempFile("Sample Region" & vbLf & "a1 R" & vbLf & "b1 R" & vbLf)))
        g.Hierarchy = hier
        ' The hierarchy is attached and also flagged as present.
        g.HierarchyPresent = True
        Dim t(,,) As Integer = g.NumberAllelesInTaxa()
        ' The values fit indexing by level, taxon and locus. At level 0 the second sample holds 2
        ' alleles at L1. At level 1, region R pools both samples: 3 alleles at L1 and 2 at L2.
        Assert.Equal(2, t(0, 1, 0))
        Assert.Equal(3, t(1, 0, 0))
        Assert.Equal(2, t(1, 0, 1))
    End Sub

    ' ---- Faults (issue 5) ----

    <Fact>
    Public Sub Fault_BrokenStickDrawsTheLastAlleleAndAcceptsOneAllele()
        ' With 1000 genes per locus, the last allele at each locus is expected to be drawn. A
        ' locus with one allele must receive every gene.
        RandomNumbers.objRandom = New Random(2)
        Dim s As New AlleleCountsInSample
        s.SampleAllelesFromBrokenStickFrequencies(2, {1000, 1000}, {2, 3})
        Assert.True(s.AlleleCounts(0, 1) > 0)
        Assert.True(s.AlleleCounts(1, 2) > 0)
        Dim one As New AlleleCountsInSample
        one.SampleAllelesFromBrokenStickFrequencies(1, {10}, {1})
        Assert.Equal(10, one.AlleleCounts(0, 0))
    End Sub

    <Fact>
    Public Sub Fault_SampleSizesAreSummedFromCounts()
        ' No sample sizes are set here; they come from the counts, 3 + 7 = 10.
        Dim s As New AlleleCountsInSample With {.NLoci = 1, .AlleleCounts = New Integer(,) {{3, 7}}}
        Assert.Equal({10}, s.SampleSizes)
    End Sub

    <Fact>
    Public Sub Fault_FrequenciesCanBeReadFirstAfterSettingCounts()
        ' The frequencies, 3/10 and 7/10, and the allele width of 2 are available straight after
        ' the counts are assigned.
        Dim s As New AlleleCountsInSample With {.NLoci = 1, .AlleleCounts = New Integer(,) {{3, 7}}}
        Assert.Equal(New Double(,) {{0.3, 0.7}}, s.AlleleFrequencies)
        Assert.Equal(2, s.MaxNAlleles)
    End Sub

    <Fact>
    Public Sub Fault_CountAllelesLooksAtEverySlot()
        Dim d As AlleleCountsInSamples = Genepop()
        ' Recounting must give the same numbers of alleles as the load did.
        d.CountAlleles()
        Assert.Equal({3, 2}, d.NAlleles)
    End Sub

    <Fact>
    Public Sub Fault_SpamKeepsTheLastLineAndSkipsATrailingBlankLine()
        ' The last line has no line break, yet L2 (1 + 1 + 2 = 4) is still read.
        Dim d As AlleleCountsInSamples = Spam("# A" & vbLf & "L1 3 4" & vbLf & "L2 1 1 2")
        Assert.Equal({"L1", "L2"}, d.LocusIDs)
        Assert.Equal(4, d.SampleSizes(0, 1))
        ' The trailing blank lines add no locus.
        Dim b As AlleleCountsInSamples = Spam("# A" & vbLf & "L1 3 4" & vbLf & "L2 1 1 2" & vbLf & vbLf)
        Assert.Equal(2, b.NLoci)
        Assert.Equal(4, b.SampleSizes(0, 1))
    End Sub

    <Fact>
    Public Sub Fault_SpamSetsPath()
        Dim path As String = TempFile("# A" & vbLf & "L1 3 4" & vbLf & "# B" & vbLf & "L1 1 1")
        Dim d As New AlleleCountsInSamples
        Assert.True(d.OpenSPAMBaseline(path))
        Assert.Equal(path, d.Path)
    End Sub

    <Fact>
    Public Sub Fault_ASecondFileReplacesIDsAndMissingData()
        ' One locus holds alleles 05 and 07. The SPAM file read next numbers its alleles 1 and 2
        ' and has B empty at L1.
        Dim gen As String = TempFile("t" & vbLf & "L1" & vbLf & "POP" & vbLf & "a, 0507" & vbLf & "POP" & vbLf & "b, 0505" & vbLf)
        Dim d As New AlleleCountsInSamples
        Assert.True(d.OpenGENEPOPFile(gen))
        Assert.Equal(New Boolean(,) {{False}, {False}}, d.DataMissing)
        Assert.True(d.OpenSPAMBaseline(TempFile("# A" & vbLf & "L1 3 4" & vbLf & "# B" & vbLf & "L1 0 0")))
        ' The second file's IDs and missing flags replace those of the first.
        Assert.Equal(New Integer(,) {{1, 2}}, d.AlleleIDs)
        Assert.Equal(New Boolean(,) {{False}, {True}}, d.DataMissing)
        ' Reading the GENEPOP file again clears B's missing flag.
        Assert.True(d.OpenGENEPOPFile(gen))
        Assert.Equal(New Boolean(,) {{False}, {False}}, d.DataMissing)
    End Sub

    <Fact>
    Public Sub Fault_AnalyticalRichnessKeepsLargeNValues()
        ' A holds 5 and 5 copies of alleles 0 and 1. B holds only 2 genes, both allele 2, which is
        ' fewer than the 3 drawn.
        Dim d As AlleleCountsInSamples = Spam("# popA" & vbLf & "L1 5 5 0" & vbLf & "# popB" & vbLf & "L1 0 0 2")
        Dim na(,) As Double = Nothing, nu(,) As Double = Nothing
        d.AllelicRichnessSamples_Analytical(3, na, nu, True)
        ' For A, 2 - 2 * C(5,3) / C(10,3) = 2 - 20/120 = 1.8333. Both of A's alleles are absent
        ' from B, so its private value is the same. With True, B still gets 1.0 for both.
        Assert.Equal(1.8333, na(0, 0), 4)
        Assert.Equal(1.0, na(1, 0), 4)
        Assert.Equal(1.8333, nu(0, 0), 4)
        Assert.Equal(1.0, nu(1, 0), 4)
    End Sub

    <Fact>
    Public Sub Fault_AddAlleleRefreshesFrequencies()
        Dim d As AlleleCountsInSamples = Spam("# A" & vbLf & "L1 3 1" & vbLf & "# B" & vbLf & "L1 2 2")
        ' Allele ID "2" is column 1. A's 3:1 gives 0.25; adding one copy gives 2/5 = 0.4 below.
        Assert.Equal(0.25, d.AlleleFrequencies(0, 0, 1), 9)
        d.AddAllele(0, 0, "2")
        Assert.Equal(0.4, d.AlleleFrequencies(0, 0, 1), 9)
    End Sub

    <Fact>
    Public Sub Fault_AddAlleleIDWidensCounts()
        Dim d As AlleleCountsInSamples = Spam("# A" & vbLf & "L1 3 1" & vbLf & "# B" & vbLf & "L1 2 2")
        Assert.Equal(0.75, d.AlleleFrequencies(0, 0, 0), 9)
        ' The new ID widens every sample by a zero column, and B's existing frequencies stay at
        ' 0.5.
        d.AddAlleleID(0, "5")
        Assert.Equal(3, d.NAlleles(0))
        Assert.Equal(0.0, d.AlleleFrequencies(1, 0, 2), 9)
        Assert.Equal(0.5, d.AlleleFrequencies(1, 0, 1), 9)
    End Sub

    <Fact>
    Public Sub Fault_RemoveZeroCountAllelesMovesIDsAndRefreshes()
        ' Allele ID 2 at L1 has zero copies in both samples, so only it is dropped. L2 keeps its
        ' three alleles.
        Dim d As AlleleCountsInSamples = Spam("# A" & vbLf & "L1 3 0 1" & vbLf & "L2 1 1 1" & vbLf &
                                              "# B" & vbLf & "L1 2 0 6" & vbLf & "L2 1 1 1")
        Assert.Equal(0.25, d.AlleleFrequencies(0, 0, 2), 9)
        d.RemoveAllelesWithZeroCount()
        Assert.Equal({2, 3}, d.NAlleles)
        ' ID 3 slides into slot 1. The frequencies become A 3/4 and 1/4, and B 2/8 and 6/8.
        Assert.Equal(1, d.AlleleIDs(0, 0))
        Assert.Equal(3, d.AlleleIDs(0, 1))
        Assert.Equal(0.75, d.AlleleFrequencies(0, 0, 0), 9)
        Assert.Equal(0.25, d.AlleleFrequencies(0, 0, 1), 9)
        Assert.Equal(0.25, d.AlleleFrequencies(1, 0, 0), 9)
        Assert.Equal(0.75, d.AlleleFrequencies(1, 0, 1), 9)
        ' The freed third slot is zeroed in both samples.
        Assert.Equal(0, d.AlleleCounts(0, 0, 2))
        Assert.Equal(0, d.AlleleCounts(1, 0, 2))
    End Sub

    <Fact>
    Public Sub Fault_DsIsZeroForIdenticalMonomorphicSamples()
        ' All homozygosities are 1, so Ds = -ln(1 / 1) = 0.
        Dim d As AlleleCountsInSamples = Spam("# A" & vbLf & "L1 10" & vbLf & "# B" & vbLf & "L1 10")
        Assert.Equal(0.0, d.Ds()(0, 1), 9)
    End Sub

End Class
