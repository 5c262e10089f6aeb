''' <summary>
''' GENEPOP data and genotype statistics (issue 4). T1 is the issue's t1.gen; its hand values are
''' in the issue.
''' </summary>
Public Module GenotypeTestFiles

    ''' <summary>
    ''' LocA uses 2-digit codes and LocB uses 3-digit codes, and n4 is missing at LocB. North has
    ''' LocA 7:1 and LocB 3:3 over 3 typed individuals. South has LocA 1:7 and LocB 3:5. The
    ''' expected values in the tests below come from these counts.
    ''' </summary>
    Public ReadOnly T1 As String = String.Join(vbLf, "Tiny test", "LocA, LocB", "POP north",
        "n1, 0101 001001", "n2, 0101 001002", "n3, 0101 002002", "n4, 0102 000000",
        "POP", "s1, 0202 001002", "s2, 0202 002002", "s3, 0202 002002", "s4, 0102 001001") & vbLf

    ''' <summary>One population whose blanks and missing heterozygotes suggest a null allele.</summary>
    Public ReadOnly NullSample As String = String.Join(vbLf, "nulls", "L1", "POP",
        "a1, 0101", "a2, 0101", "a3, 0101", "a4, 0202", "a5, 0202",
        "a6, 0102", "a7, 0102", "a8, 0102", "a9, 0000", "a10, 0000") & vbLf

    ''' <summary>One population with longer IDs and allele codes 1 and 3, for a second read.</summary>
    Public ReadOnly Second As String = String.Join(vbLf, "Second", "L1", "POP", "long1, 0103", "long2, 0303") & vbLf

    ''' <summary>
    ''' The text goes to a temporary file, and the read must succeed before any statistic is
    ''' checked.
    ''' </summary>
    Public Function ReadSamples(ByVal text As String) As CGenotypesInSamples
        Dim g As New CGenotypesInSamples
        Assert.True(g.ReadGENEPOPFile(TempFile(text)))
        Return g
    End Function

    ''' <summary>
    ''' The whole file is read first, and then only population pop is copied into a single sample.
    ''' </summary>
    Public Function ReadPopulation(ByVal text As String, ByVal pop As Integer) As CGenotypesInSample
        Dim gp As New CGENEPOPGenotypes
        Assert.True(gp.ReadGENEPOPFile(TempFile(text)))
        Dim s As New CGenotypesInSample
        s.ReadDataFromGENEPOPFile_SinglePopulation(gp, pop)
        Return s
    End Function

    ''' <summary>
    ''' Averages one row over all of its columns, for example one population's Hexp over loci.
    ''' </summary>
    Public Function MeanOver(ByVal m(,) As Double, ByVal row As Integer) As Double
        Dim sum As Double
        For j As Integer = 0 To m.GetUpperBound(1)
            sum += m(row, j)
        Next
        Return sum / (m.GetUpperBound(1) + 1)
    End Function

End Module

Public Class CGENEPOPGenotypesTests

    <Fact>
    Public Sub Job1_ReadsEveryGenotypeFormatAndTheTables()
        Dim gp As New CGENEPOPGenotypes
        ' Four loci are given on separate lines, each in its own genotype form: 2-digit pairs,
        ' 3-digit pairs, slash-separated pairs, and single-character pairs that include nucleotide
        ' letters.
        Assert.True(gp.ReadGENEPOPFile(TempFile(String.Join(vbLf, "Formats", "L1", "L2", "L3", "L4",
            "POP", "x1, 0102 110105 1/12 13", "x2, 0000 110110 12/12 AC", "POP", "y1, 0202 000000 0/0 GT"))))
        Assert.Equal({"L1", "L2", "L3", "L4"}, gp.LocusIDs)
        ' Neither POP line carries a name, so each population takes its first individual's ID.
        Assert.Equal({"x1", "y1"}, gp.PopIDs)
        ' "110105" gives alleles 110 and 105, and the IDs are stored in ascending order.
        Assert.Equal({105, 110}, {gp.AlleleIDs(1, 0), gp.AlleleIDs(1, 1)})
        ' Genotypes hold indices into AlleleIDs: x1's 110 is index 1 and its 105 is index 0.
        ' Missing copies are -1.
        Assert.Equal({1, 0, -1, -1}, {gp.Genotypes(0, 0, 1, 0), gp.Genotypes(0, 0, 1, 1), gp.Genotypes(0, 1, 0, 0), gp.Genotypes(1, 0, 1, 1)})
        ' The sizes count genes: x1 alone is typed at L1, giving 2. y1's "0/0" gives 0.
        Assert.Equal({2, 0, 4}, {gp.SampleSizes(0, 0), gp.SampleSizes(1, 2), gp.SampleSizes(0, 3)})
        ' The counts {2, 1, 1, 0} for "13" and "AC" fit A and C being read as alleles 1 and 2.
        Assert.Equal({2, 1, 1, 0}, {gp.AlleleCounts(0, 3, 0), gp.AlleleCounts(0, 3, 1), gp.AlleleCounts(0, 3, 2), gp.AlleleCounts(0, 3, 3)})
        ' At L3, "1/12" and "12/12" give allele 12 three of 4 copies.
        Assert.Equal(0.75, gp.AlleleFrequencies(0, 2, 1), 10)
        Assert.Contains("x1    " & "     2     1     1     0", gp.AlleleCountsToString())
        ' Missing genotypes print as question marks as wide as the locus' codes.
        Assert.Contains("x2" & vbTab & "???/???" & vbTab & "110/110" & vbTab & " 12/12 ", gp.GenotypesToString())

        Dim g As CGenotypesInSamples = ReadSamples(T1)
        ' North holds 7 copies of 01 and 1 of 02 at LocA, which print as 0.88 and 0.13 as
        ' frequencies.
        Assert.Contains("north         7     1", g.AlleleCountsToString())
        Assert.Contains("n4" & vbTab & "  1/2  " & vbTab & "  ?/?  ", g.GenotypesToString())
        Assert.Contains("north      0.88  0.13", g.AlleleFrequenciesToString())
        Assert.Contains("north" & vbTab & "4    " & vbTab & "4    " & vbTab & "3    ", g.SampleSizesToString())
        ' LocA has no missing genotype, shown as "-". LocB has one missing, n4.
        Assert.Contains("north" & vbTab & "-    " & vbTab & "1    ", g.MissingDataCountsToString())

        Dim s As CGenotypesInSample = ReadPopulation(T1, 1)
        Assert.Equal({"s1", "s2", "s3", "s4"}, s.SampleIDs)
        ' Each south individual is typed at both loci, so each locus has 8 genes.
        Assert.Equal("LocA" & vbTab & "8" & vbCrLf & "LocB" & vbTab & "8", s.SampleSizesToString())
        Dim one As New CGenotypesInSample
        Assert.True(one.ReadGENEPOPFile(TempFile(NullSample)))
        Assert.Equal(16, one.SampleSizes(0))
        ' The two 0000 individuals are left out, giving 16 genes. Allele 1 appears 9 times and
        ' allele 2 appears 7 times.
        Assert.Contains("L1" & vbCrLf & "1" & vbTab & "0.5625" & vbCrLf & "2" & vbTab & "0.4375", one.AlleleFrequenciesToString())
    End Sub

    <Fact>
    Public Sub Fault_TitleIsFreeTextAndAFileWithoutPopIsRejected()
        Dim gp As New CGENEPOPGenotypes, nClosed As Integer
        ' The title line contains digits but is still read as free text. The read shows no message
        ' and finds both populations.
        Dim titled As String = "Population study 2020" & T1.Substring(T1.IndexOf(vbLf))
        Assert.True(WithMessagesClosed(Function() gp.ReadGENEPOPFile(TempFile(titled)), nClosed))
        Assert.Equal(0, nClosed)
        Assert.Equal(2, gp.NPops)
        ' A file with no POP line must fail, with at least one message shown.
        Assert.False(WithMessagesClosed(Function() New CGENEPOPGenotypes().ReadGENEPOPFile(TempFile("Population study" & vbLf & "L1" & vbLf & "a, 0101" & vbLf)), nClosed))
        Assert.True(nClosed >= 1)
    End Sub

    <Fact>
    Public Sub Fault_ASecondReadStartsAfresh()
        Dim gp As New CGENEPOPGenotypes, fresh As New CGENEPOPGenotypes
        Assert.True(gp.ReadGENEPOPFile(TempFile(T1)))
        Assert.Contains("north", gp.AlleleCountsToString() & gp.GenotypesToString())
        Assert.True(gp.ReadGENEPOPFile(TempFile(Second)))
        Assert.True(fresh.ReadGENEPOPFile(TempFile(Second)))
        ' Reading a second file into the same object must leave no populations, sizes or alleles
        ' from T1.
        Assert.Equal({1, 2, 2}, {gp.NPops, gp.MaxNIndsPerPop, gp.MaxNAlleles})
        Assert.Equal(fresh.AlleleCountsToString() & fresh.GenotypesToString(), gp.AlleleCountsToString() & gp.GenotypesToString())
    End Sub

    <Fact>
    Public Sub Fault_AnUnreadableGenotypeGivesTheMessageAndFalse()
        Dim nClosed As Integer
        ' "0a02" is not a number, so the read gives exactly one message and returns False.
        Assert.False(WithMessagesClosed(Function() New CGENEPOPGenotypes().ReadGENEPOPFile(TempFile("Bad" & vbLf & "L1" & vbLf & "POP" & vbLf & "a1, 0a02" & vbLf)), nClosed))
        Assert.Equal(1, nClosed)
    End Sub

End Class

Public Class CGenotypeDataTests

    <Fact>
    Public Sub Fault_PaddedLocusIDsDefaultAfterSimulation()
        RandomNumbers.objRandom = New Random(1)
        Dim s As New CGenotypesInSample
        ' Simulated data carry no locus IDs, so the outputs label the loci Locus1 and Locus2.
        s.SimulateGenotypes_RUG(2, 2, 5, 2, 3)
        Assert.StartsWith("Locus1" & vbTab, s.HexpToString())
        Assert.Equal("Locus1" & vbTab & "10" & vbCrLf & "Locus2" & vbTab & "10", s.SampleSizesToString())
        Assert.Contains("Locus2" & vbTab & "3", s.NAllelesToString())
        Dim f As New CGenotypesInSample
        f.SimulateGenotypes_Families(2, 4, 2, 3)
        Assert.Contains("Locus2" & vbTab, f.HexpToString())
    End Sub

End Class

Public Class CGenotypesInSamplesTests

    <Fact>
    Public Sub Job2_Differentiation()
        Dim g As CGenotypesInSamples = ReadSamples(T1)
        ' The matrix is symmetric. With two populations, the overall theta equals this single
        ' pair.
        Assert.Equal(0.319963, g.ThetaWCPairwise()(0, 1), 6)
        Assert.Equal(0.319963, g.ThetaWCPairwise()(1, 0), 6)
        Assert.Equal(0.319963, g.ThetaWC(), 6)
        Assert.Contains("Overall theta = 0.3200", g.ThetaWCPairwiseToString())
        ' The random-union version gives a different value, 0.366232, on the same data.
        Assert.Equal(0.366232, g.ThetaWCPairwise_RandomUnion()(0, 1), 6)
    End Sub

    <Fact>
    Public Sub Job3_Distances()
        Dim g As CGenotypesInSamples = ReadSamples(T1)
        ' Jxy = (2 * 0.875 * 0.125 + 0.5) / 2 = 0.359375. Jx and Jy are 1 minus the mean Hexp:
        ' 0.575 and 0.607143. Then -ln(0.359375 / 0.590853) = 0.4972.
        Assert.Equal(0.497201, g.Ds()(0, 1), 6)
        ' Here 0.5 takes the place of sqrt(Jx Jy) in the denominator.
        Assert.Equal(-Math.Log(0.359375 / 0.5), g.DsBottleneck(0.5)(1, 0), 10)
        Assert.Equal(0.359375, g.NeiJxy(False)(0, 1), 10)
        ' With True the result is 1 - 0.359375.
        Assert.Equal(0.640625, g.NeiJxy(True)(1, 0), 10)
        ' n1 (0101 001001) against n4 (0102, LocB missing) and s2 (0202 002002)
        Assert.Equal(0.5, g.D_AllelesShared(1)(0, 3), 10)
        ' Individuals are numbered across populations, so index 3 is n4 and index 5 is s2. n1 and
        ' n4 share one LocA allele and LocB is skipped, giving 0.5. n1 and s2 share nothing,
        ' giving 1.
        Assert.Equal(1.0, g.D_AllelesShared(1)(0, 5), 10)
        Assert.Equal(0.59375, g.D_AllelesShared_PopToPop(1)(0, 1), 10)
        ' The proportion shared is 1 minus the population distance, 0.59375.
        Assert.Equal(0.40625, g.PAllelesShared_PopToPop(1)(1, 0), 10)
    End Sub

    <Fact>
    Public Sub Job4_HeterozygosityAndHardyWeinbergTest()
        Dim g As CGenotypesInSamples = ReadSamples(T1)
        Dim h(,) As Double = g.Hexp
        ' The unbiased values: north LocA (1 - 0.78125) * 8/7 = 0.25, north LocB 0.5 * 6/5 = 0.6,
        ' and south LocB 0.46875 * 8/7 = 0.535714.
        Assert.Equal({0.25, 0.6, 0.25, 0.535714}, {Math.Round(h(0, 0), 6), Math.Round(h(0, 1), 6), Math.Round(h(1, 0), 6), Math.Round(h(1, 1), 6)})
        Assert.Equal((0.25 + 0.6 + 0.25 + 0.535714286) / 4, g.HexpGlobal(), 6)
        Dim north As CGenotypesInSample = ReadPopulation(T1, 0)
        Assert.Equal(0.6, north.Hexp()(1), 10)
        ' Only n2 is heterozygous of the three typed at LocB.
        Assert.Equal(1 / 3, north.Hobs()(1), 10)
        ' Exact p-values by enumerating all permutations of the LocB alleles: 9/35 and 3/7.
        RandomNumbers.objRandom = New Random(4)
        ' A 0.03 band fits estimates from 2000 steps with the seed fixed.
        Dim p(,) As Double = g.HWTestPValuesRoussetRaymond(2000)
        Assert.InRange(p(0, 1), 9 / 35 - 0.03, 9 / 35 + 0.03)
        Assert.InRange(p(1, 1), 3 / 7 - 0.03, 3 / 7 + 0.03)
        ' The single-sample test must agree with the north column of the multi-sample test.
        Assert.InRange(north.HWTestPValuesRoussetRaymond(2000)(1), 9 / 35 - 0.03, 9 / 35 + 0.03)
    End Sub

    <Fact>
    Public Sub Job5_AssignmentLikelihoods()
        ' Sums over individuals of their mean log likelihood per typed locus, own genotype left out.
        Dim l(,) As Double = ReadSamples(T1).PIndFromPops()
        ' Each population's individuals score higher against their own population than against the
        ' other.
        Assert.Equal(-5.343928, l(0, 0), 6)
        Assert.Equal(-7.911065, l(0, 1), 6)
        Assert.Equal(-7.776334, l(1, 0), 6)
        Assert.Equal(-4.826204, l(1, 1), 6)
    End Sub

    <Fact>
    Public Sub Job6_Export()
        ' A unique temporary file avoids clashing with other runs.
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".str")
        Assert.True(ReadSamples(T1).WriteSTRUCTUREFile(path))
        Dim lines() As String = File.ReadAllLines(path)
        ' Two lines per individual, one per gene copy, give 8 * 2 = 16 lines. The columns are the
        ' ID, the 1-based population, and then each locus' allele.
        Assert.Equal(16, lines.Length)
        ' n4's missing LocB is written as -9. s4's second copy is 02 at LocA and 001 at LocB.
        Assert.Equal({"n1  1     1   1", "n4  1     1  -9", "n4  1     2  -9", "s4  2     2   1"}, {lines(0), lines(6), lines(7), lines(15)})

        Dim text As String = ReadPopulation(T1, 0).GENEPOPFileToString()
        ' Alleles are rewritten as 2-digit indices, so LocB 001001 becomes 0101 and missing
        ' becomes 0000.
        Assert.Contains("POP" & vbCrLf & "n1, 0101 0101", text)
        ' The written text ends with no line break after the last individual.
        Assert.EndsWith("n4, 0102 0000", text)
        Dim back As CGenotypesInSamples = ReadSamples(text)
        Assert.Equal(1, back.NPops)
        ' Reading the written text back keeps the frequencies, so north's LocB Hexp is again 0.6.
        Assert.Equal(0.6, back.Hexp(0, 1), 10)
    End Sub

    <Fact>
    Public Sub Job7_CoalescentSimulationsMatchTheory()
        ' IAM, theta = 4 Ne u = 1: two genes of one deme are identical with probability 1/(1 + theta).
        RandomNumbers.objRandom = New Random(5)
        Dim iso As New CIsolationHistory
        ' 4 * 100 * 0.0025 gives theta 1, so Hexp is near 0.5. Genes of the two populations are
        ' identical only if neither lineage mutates over the 200 generations since the split. That
        ' chance, e^(-2 * 0.0025 * 200) = e^(-1), is then multiplied by 1 / (1 + theta).
        iso.MakeIsoHist_PerfectBifurcatingTree(2, 100, 200, 20, "IAM", 0.0025, 200)
        Dim g As New CGenotypesInSamples
        g.SimulateCoalescentData_Isolation(iso)
        Assert.InRange(g.HexpGlobal(), 0.46, 0.54)
        Assert.InRange(g.NeiJxy(False)(0, 1), Math.Exp(-1) / 2 - 0.05, Math.Exp(-1) / 2 + 0.05)

        ' Island model, m = u = 1/(4 Ne): identities 0.4 within and 0.2 between demes.
        Dim mig As New CMigrationHistory
        mig.MakeMigEvoHist_IslandModel(200, 20, 2, 100, 0.0025, 0.0025, "IAM")
        g = New CGenotypesInSamples
        g.SimulateCoalescentData_Migration(mig)
        ' Hexp is 1 minus the within-deme identity: 1 - 0.4 = 0.6.
        Assert.InRange(g.HexpGlobal(), 0.56, 0.64)
        Assert.InRange(g.NeiJxy(False)(0, 1), 0.15, 0.25)

        ' SSM, theta = 1: heterozygosity 1 - 1/sqrt(1 + 2 theta).
        Dim eu As CGenotypesInSamples = WithMessagesClosed(Function() g.SimulateEuropeBottleneck(100, 1000, 0.0025, 100, 20, 10))
        ' The returned data are recounted before Hexp is read.
        eu.CalculateCountsFrequenciesSampleSizes()
        ' 1 - 1 / sqrt(3) = 0.4226, checked within 0.05.
        Assert.InRange(MeanOver(eu.Hexp, 0), 0.3726, 0.4726)
        Assert.InRange(MeanOver(eu.Hexp, 1), 0.3726, 0.4726)
    End Sub

    <Fact>
    Public Sub Fault_HWTestCountsTiesSoAMonomorphicPatternGivesOne()
        RandomNumbers.objRandom = New Random(7)
        ' At LocA each population has 7 copies of one allele and 1 of the other. Every arrangement
        ' then has the same single heterozygote, so all draws tie with the observed data and p is
        ' 1.
        Dim p(,) As Double = ReadSamples(T1).HWTestPValuesRoussetRaymond(200)
        Assert.Equal({1.0, 1.0}, {p(0, 0), p(1, 0)})
        Assert.Equal(1.0, ReadPopulation(T1, 0).HWTestPValuesRoussetRaymond(200)(0))
    End Sub

    <Fact>
    Public Sub Fault_NeiJxyDividesByLoci()
        Dim g As CGenotypesInSamples = ReadSamples("same" & vbLf & "L" & vbLf & "POP" & vbLf & "a1, 0102" & vbLf & "a2, 0102" & vbLf & "POP" & vbLf & "b1, 0102" & vbLf & "b2, 0102" & vbLf)
        ' Both populations are 0.5/0.5, so Jxy = 0.25 + 0.25. With one locus the mean stays 0.5.
        Assert.Equal(0.5, g.NeiJxy(False)(0, 1), 10)
    End Sub

    <Fact>
    Public Sub Fault_PIndFromPopsDoesNotDependOnTheOrderOfIndividuals()
        ' Swaps the lines of n1 and n4, using "x" as a placeholder that appears nowhere else in
        ' T1.
        Dim reordered As String = T1.Replace("n1, 0101 001001", "x").Replace("n4, 0102 000000", "n1, 0101 001001").Replace("x", "n4, 0102 000000")
        Dim a(,) As Double = ReadSamples(T1).PIndFromPops(), b(,) As Double = ReadSamples(reordered).PIndFromPops()
        For i As Integer = 0 To 3
            ' i \ 2 and i Mod 2 walk the four cells of the 2 x 2 matrix.
            Assert.Equal(a(i \ 2, i Mod 2), b(i \ 2, i Mod 2), 10)
        Next
    End Sub

    <Fact>
    Public Sub Fault_DsIsMissingWhenEitherHomozygosityIsZero()
        ' One 0102 heterozygote has unbiased homozygosity (2 * 0.5 - 1) / 1 = 0, so Ds is reported
        ' as 9999 in either order.
        Dim a As String = "POP" & vbLf & "a, 0102" & vbLf, b As String = "POP" & vbLf & "b1, 0101" & vbLf & "b2, 0102" & vbLf
        Assert.Equal(9999.0, ReadSamples("ab" & vbLf & "L" & vbLf & a & b).Ds()(0, 1))
        Assert.Equal(9999.0, ReadSamples("ba" & vbLf & "L" & vbLf & b & a).Ds()(0, 1))
    End Sub

    <Fact>
    Public Sub Fault_EuropeBottleneckSplitsAtT()
        RandomNumbers.objRandom = New Random(3)
        For Each t As Integer In {1, 1000}
            Dim eu As CGenotypesInSamples = WithMessagesClosed(Function() New CGenotypesInSamples().SimulateEuropeBottleneck(100, t, 0.0025, 50, 20, 10))
            eu.CalculateCountsFrequenciesSampleSizes()
            ' With t as the second argument, t = 1 leaves the populations nearly alike, while t =
            ' 1000 gives theta between 0.3 and 0.7.
            If t = 1 Then Assert.InRange(eu.ThetaWCPairwise()(0, 1), 0.0, 0.05)
            If t = 1000 Then Assert.InRange(eu.ThetaWCPairwise()(0, 1), 0.3, 0.7)
        Next
    End Sub

    <Fact>
    Public Sub Fault_DefaultIDsAreUsedOnSimulatedData()
        RandomNumbers.objRandom = New Random(2)
        Dim iso As New CIsolationHistory
        iso.MakeIsoHist_PerfectBifurcatingTree(2, 100, 2, 4, "IAM", 0.0025, 200)
        ' Each call builds a new object, so IDs left by an earlier call cannot carry over.
        Dim fresh As Func(Of CGenotypesInSamples) = Function()
                                                         Dim g As New CGenotypesInSamples
                                                         g.SimulateCoalescentData_Isolation(iso)
                                                         Return g
                                                     End Function
        ' 4 genes per sample give 2 individuals, named Ind<individual>_<population>, so the
        ' longest ID, "Ind1_1", has 6 characters.
        Assert.Equal(6, fresh().MaxL_IndIDs)
        Assert.StartsWith("Pop1" & vbCrLf & "Ind1_1" & vbTab, fresh().GenotypesToString())
        Assert.Equal({"Ind1_1", "Ind2_1", "Ind1_2", "Ind2_2"}, fresh().IndIDsList())
        Dim eu As CGenotypesInSamples = WithMessagesClosed(Function() fresh().SimulateEuropeBottleneck(100, 10, 0.0025, 2, 2, 2))
        ' Default population IDs such as "Pop1" are 4 characters long.
        Assert.Equal(4, eu.PopIDsMaxLength)
    End Sub

    <Fact>
    Public Sub Fault_ASecondFileReplacesTheCachedTables()
        Dim g As CGenotypesInSamples = ReadSamples(T1)
        Assert.Equal(0.25, g.Hexp(0, 0), 10)
        Assert.False(g.DataMissing(0, 0))
        Assert.Equal(4, g.NGenotypesPopLocus(1, 1))
        ' The longest ID in T1 is 2 characters, for example "n1"; after the second read it is 5,
        ' from "long1".
        Assert.Equal(2, g.MaxL_IndIDs)
        Assert.True(g.ReadGENEPOPFile(TempFile(Second)))
        Dim f As CGenotypesInSamples = ReadSamples(Second)
        Assert.Equal(f.Hexp, g.Hexp)
        Assert.Equal(f.DataMissing, g.DataMissing)
        Assert.Equal(f.NGenotypesPopLocus, g.NGenotypesPopLocus)
        Assert.Equal(5, g.MaxL_IndIDs)
    End Sub

End Class

Public Class CGenotypesInSampleTests

    <Fact>
    Public Sub Job7_SimulationsFollowTheirModels()
        RandomNumbers.objRandom = New Random(11)
        ' Broken-stick frequencies of 3 alleles have mean heterozygosity (3 - 1)/(3 + 1), in
        ' Hardy-Weinberg proportions.
        Dim s As New CGenotypesInSample
        ' Hexp for 3 alleles averages (3 - 1) / (3 + 1) = 0.5. Hobs should match it under
        ' Hardy-Weinberg proportions.
        s.SimulateGenotypesFromBrokenStickFrequencies(100, 200, 3)
        Assert.InRange(s.Hexp().Average(), 0.47, 0.53)
        Assert.InRange(s.Hobs().Average() - s.Hexp().Average(), -0.02, 0.02)

        ' Full sibs take allele 0 from parent F and allele 1 from parent M, each copy half the time.
        s = New CGenotypesInSample
        s.SimulateGenotypes_Families(50, 6, 10, 4)
        ' Each family fills 6 rows: two parents at f * 6 and f * 6 + 1, and four offspring after
        ' them. Copy k of an offspring must come from parent k.
        Dim g(,,) As Integer = s.Genotypes, nFirst, nHet As Integer
        For f As Integer = 0 To 49
            For sib As Integer = f * 6 + 2 To f * 6 + 5
                For l As Integer = 0 To 9
                    For k As Integer = 0 To 1
                        Dim parent As Integer = f * 6 + k
                        Assert.Contains(g(sib, l, k), {g(parent, l, 0), g(parent, l, 1)})
                        If g(parent, l, 0) <> g(parent, l, 1) Then
                            nHet += 1
                            If g(sib, l, k) = g(parent, l, 0) Then nFirst += 1
                        End If
                    Next
                Next
            Next
        Next
        ' Over heterozygous parents, the first allele is passed on about half the time.
        Assert.InRange(nFirst / nHet, 0.45, 0.55)

        ' Offspring of random mating carry the parents' allele frequencies.
        s = New CGenotypesInSample
        s.SimulateGenotypes_RUG(10, 10, 1000, 10, 3)
        For l As Integer = 0 To 9
            For a As Integer = 0 To 2
                Assert.InRange(s.AlleleFrequencies(l, a) - s.AlleleFrequenciesParents(l, a), -0.05, 0.05)
            Next
        Next

        ' Poisson(4) families: about 1000 / 4 families, offspring carry the parents' frequencies.
        s = New CGenotypesInSample
        s.SimulateGenotypes_MonogamousPoissonFamilies(1000, 10, 3)
        Dim last As String = s.SampleIDs(999)
        ' The family number sits between the sixth character and the first "." of the last ID, and
        ' about 1000 / 4 = 250 families are expected.
        Assert.InRange(CInt(last.Substring(6, last.IndexOf(".") - 6)), 220, 280)
        For l As Integer = 0 To 9
            For a As Integer = 0 To 2
                Assert.InRange(s.AlleleFrequencies(l, a) - s.AlleleFrequenciesParents(l, a), -0.06, 0.06)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Fault_AlleleFrequenciesToStringAfterSimulation()
        RandomNumbers.objRandom = New Random(1)
        Dim s As New CGenotypesInSample
        s.SimulateGenotypes_Families(2, 4, 2, 3)
        ' Simulated data get the default locus name and allele ID 1 in the frequency table.
        Assert.StartsWith("Locus1" & vbCrLf & "1" & vbTab, s.AlleleFrequenciesToString())
    End Sub

    <Fact>
    Public Sub Fault_ReadingAMissingFileReturnsFalse()
        Dim s As New CGenotypesInSample
        Assert.False(WithMessagesClosed(Function() s.ReadGENEPOPFile(System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString()))))
    End Sub

    <Fact>
    Public Sub Fault_ClearDataAndReadingAPopulationDropCachedCounts()
        RandomNumbers.objRandom = New Random(3)
        Dim w As New GenotypesInSample_WithNulls
        For run As Integer = 1 To 3
            ' The same object is reused, so its homozygote count must follow the current run's
            ' genotypes each time.
            w.SimulateGenotypesFromBrokenStickAlleleFrequenices_WithNullAllele(30, 1, 3, 0.1)
            Dim nHom As Integer = 0
            For i As Integer = 0 To 29
                If w.Genotypes(i, 0, 0) = 0 AndAlso w.Genotypes(i, 0, 1) = 0 Then nHom += 1
            Next
            Assert.Equal(nHom, w.GenotypeCounts(0, 0, 0))
        Next

        Dim gp As New CGENEPOPGenotypes
        gp.ReadGENEPOPFile(TempFile(T1))
        Dim s As New CGenotypesInSample
        s.ReadDataFromGENEPOPFile_SinglePopulation(gp, 0)
        Assert.Equal(0.6, s.Hexp()(1), 10)
        s.ReadDataFromGENEPOPFile_SinglePopulation(gp, 1)
        ' Taking population 1 after population 0 must replace the frequencies: south LocB is 3/8
        ' and its Hexp is 0.535714.
        Assert.Equal(0.375, s.AlleleFrequencies(1, 0), 10)
        Assert.Equal(0.535714, s.Hexp()(1), 6)
    End Sub

    <Fact>
    Public Sub Fault_SimulationsAndReadsDropTheOldDataAndIDs()
        RandomNumbers.objRandom = New Random(4)
        Dim ids As String = "ids" & vbLf & "L1" & vbLf & "POP" & vbLf & "a, 0507" & vbLf & "b, 0707" & vbLf
        Dim s As New CGenotypesInSample
        Assert.True(s.ReadGENEPOPFile(TempFile(ids)))
        ' "a, 0507" and "b, 0707" give allele 05 one of 4 copies.
        Assert.Equal(0.25, s.AlleleFrequencies(0, 0), 10)
        Assert.Equal({4}, s.SampleSizes)
        s.SimulateGenotypes_Families(2, 4, 3, 5)
        ' Three loci of five alleles give frequency bounds (2, 4). Two families of 4 give 16 genes
        ' per locus.
        Assert.Equal({2, 4}, {s.AlleleFrequencies.GetUpperBound(0), s.AlleleFrequencies.GetUpperBound(1)})
        Assert.Equal({16, 16, 16}, s.SampleSizes)
        Assert.EndsWith("Locus3" & vbTab & "5", s.NAllelesToString())
        Dim c As New CGenotypesInSample
        Assert.True(c.ReadGENEPOPFile(TempFile(ids)))
        Assert.Equal(7, c.AlleleIDs(0, 1))
        c.SimulateGenotypesFromBrokenStickFrequencies(5, 1, 3, False)
        ' Simulation replaces the file's IDs 5 and 7 with 1, 2 and 3.
        Assert.Equal(New Integer(,) {{1, 2, 3}}, c.AlleleIDs)
        Assert.Equal(1.0, c.AlleleFrequencies(0, 0) + c.AlleleFrequencies(0, 1) + c.AlleleFrequencies(0, 2), 10)
        Assert.True(c.ReadGENEPOPFile(TempFile(ids)))
        ' Reading the file again restores 07's share of 3/4.
        Assert.Equal(0.75, c.AlleleFrequencies(0, 1), 10)
    End Sub

End Class

Public Class CGenotypesInSample_SimulateFromAlleleFreqsTests

    <Fact>
    Public Sub Job7_AllelesAreEquallyFrequent()
        RandomNumbers.objRandom = New Random(6)
        Dim a As New CGenotypesInSample_SimulateFromAlleleFreqs, b As New CGenotypesInSample_SimulateFromAlleleFreqs
        ' The two methods take loci and individuals in opposite order, so both produce 20 loci of
        ' 200 individuals with 4 alleles, each allele near 0.25.
        a.SimulateGenotypes(20, 200, 4)
        b.SimulateGenotypes_EquiFrequentAlleles(200, 20, 4)
        For l As Integer = 0 To 19
            For k As Integer = 0 To 3
                Assert.InRange(a.AlleleFrequencies(l, k), 0.15, 0.35)
                Assert.InRange(b.AlleleFrequencies(l, k), 0.15, 0.35)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Fault_SimulateGenotypesSetsSampleSizesAndAlleleIDs()
        RandomNumbers.objRandom = New Random(6)
        Dim a As New CGenotypesInSample_SimulateFromAlleleFreqs
        a.SimulateGenotypes(2, 10, 3)
        ' 10 individuals give 20 genes per locus, and allele k is named "A" followed by k + 1.
        Assert.Equal({20, 20}, a.SampleSizes)
        For l As Integer = 0 To 1
            For k As Integer = 0 To a.NAlleles(l) - 1
                Assert.Equal("A" & (k + 1), a.AlleleIDs(l, k))
            Next
        Next
    End Sub

End Class

Public Class NullAlleleTests

    <Fact>
    Public Sub Job8_NullAlleleEstimatesAndSimulation()
        RandomNumbers.objRandom = New Random(8)
        Dim w As New GenotypesInSample_WithNulls
        Assert.True(w.ReadGENEPOPFile(TempFile(NullSample)))
        ' The EM estimate needs each locus flagged as possibly carrying a null allele.
        w.NullPresent = {True}
        Assert.Equal(0.13514, w.EstimateNullAlleleFrequencies_EM()(0), 4)
        ' The null allele is listed first, and all three frequencies sum to 1.
        Assert.Equal("Locus: L1" & vbCrLf & "NULL" & vbTab & "0.1351" & vbCrLf & "1" & vbTab & "0.4865" & vbCrLf & "2" & vbTab & "0.3784" & vbCrLf, w.AlleleFrequenciesWithNullToString())
        Dim nNull As Integer
        For i As Integer = 1 To 20000
            If w.DrawRandomAllele(0) = -1 Then nNull += 1
        Next
        ' Null draws return -1. Over 20000 draws the standard error is about 0.0024, well inside
        ' the 0.008 band.
        Assert.InRange(nNull / 20000, 0.1351 - 0.008, 0.1351 + 0.008)

        Dim ws As New GenotypesInSamples_WithNulls
        Assert.True(ws.ReadGENEPOPFile(TempFile(NullSample)))
        ws.NullPresent = {True}
        ' The multi-sample version returns a population-by-locus matrix with the same estimate.
        Assert.Equal(0.13514, ws.EstimateNullAlleleFrequencies_EM()(0, 0), 4)
        Assert.Contains("a1    0.135  0.486  0.378", ws.AlleleFrequenciesToStringWithNulls())

        ' The null allele of a simulation is found again from the apparent homozygotes and blanks.
        w = New GenotypesInSample_WithNulls
        w.SimulateGenotypesFromBrokenStickAlleleFrequenices_WithNullAllele(1000, 8, 5, 0.05)
        w.NullPresent = Enumerable.Repeat(True, 8).ToArray()
        Dim nf() As Double = w.EstimateNullAlleleFrequencies_EM(), diff As Double
        For l As Integer = 0 To 7
            diff += Math.Abs(nf(l) - w.NullFrequencyParametric(l)) / 8
        Next
        ' The mean absolute error across 8 loci of 1000 individuals must stay within 0.04.
        Assert.InRange(diff, 0.0, 0.04)
    End Sub

End Class
