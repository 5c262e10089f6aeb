''' <summary>
''' Coalescent simulation: histories, gene trees, mutation, tree output and genotypes. Random
''' results are checked against coalescent theory with fixed seeds; tolerances are 3-4 standard errors.
''' </summary>
Public Class CoalescentTests

    Public Const EvhFile As String =
        "EVH test" & vbLf &
        "ID=test" & vbLf &
        "NUMBER OF SAMPLES=2" & vbLf &
        "NUMBER OF LOCI=5" & vbLf &
        "MUTATION MODEL=IAM" & vbLf &
        "MUTATION RATE=10^-4" & vbLf &
        "NUMBER OF GENES SAMPLED=20,20" & vbLf &
        "BEGIN Ne" & vbLf &
        "pop1 1000" & vbLf &
        "pop2 500" & vbLf

    Private Shared Function MeanRootTime(ByVal runs As Integer, ByVal grow As Action(Of CGeneTree)) As Double
        Dim sum As Double
        For r As Integer = 1 To runs
            Dim t As New CGeneTree
            grow(t)
            sum += t.Times(t.NNodes - 1)
        Next
        Return sum / runs
    End Function

    ''' <summary>One population of size ne holding n genes, with no migration.</summary>
    Private Shared Function OnePop(ByVal ne As Integer, ByVal n As Integer, ByVal u As Double, ByVal model As String, Optional ByVal nLoci As Integer = 1) As CMigrationHistory
        Dim mh As New CMigrationHistory
        mh.MakeMigEvoHist_LinearSteppingStones(nLoci, n, 1, ne, 0, u, model)
        Return mh
    End Function

    ''' <summary>Tips 0 and 1 join at time 1 (node 3), which joins tip 2 at time 3 (root 4).</summary>
    Private Shared Function ThreeTipTree() As CGeneTree
        Return New CGeneTree With {.NNodes = 5, .Times = {0, 0, 0, 1, 3}, .Ancestors = {3, 3, 4, 4, -1}}
    End Function

    ''' <summary>Chance that two distinct genes of a sample at one locus carry the same allele, averaged over loci.</summary>
    Private Shared Function Identity(ByVal counts(,,) As Integer, ByVal pop As Integer, ByVal n As Integer) As Double
        Dim sum As Double
        For locus As Integer = 0 To counts.GetUpperBound(1)
            For a As Integer = 0 To counts.GetUpperBound(2)
                sum += counts(pop, locus, a) * (counts(pop, locus, a) - 1) / (n * (n - 1))
            Next
        Next
        Return sum / (counts.GetUpperBound(1) + 1)
    End Function

    ' ---- Jobs ----

    <Fact>
    Public Sub IsolationHistoriesDescribeTheirSplits()
        Dim Describe = Function(h As CIsolationHistory) h.AncestralPopulations.Cast(Of CIsolationHistory.AncestralPopulation)() _
            .Select(Function(a) a.PopIndex & "@" & a.TimePeriod & "=" & String.Join(",", a.DescendantPopulations)).ToArray()
        Dim bif As New CIsolationHistory
        bif.MakeIsoHist_PerfectBifurcatingTree(4, 100, 2, 10, "IAM", 0.001, 100, 200)
        Assert.Equal(New Integer() {0, 100, 200}, bif.TimePeriods)
        Assert.Equal(7, bif.NPopsTotal)
        Assert.Equal(New Integer() {10, 10, 10, 10}, bif.SampleSizes)
        Assert.Equal(New String() {"4@1=0,1", "5@1=2,3", "6@2=4,5"}, Describe(bif))
        Dim ladder As New CIsolationHistory
        ladder.MakeIsoHist_PerfectLadderTree(4, 100, 2, 10, "IAM", 0.001, 100, 200, 300)
        Assert.Equal(New Integer() {0, 100, 200, 300}, ladder.TimePeriods)
        Assert.Equal(New String() {"4@1=3,2", "5@2=4,1", "6@3=5,0"}, Describe(ladder))
    End Sub

    <Fact>
    Public Sub MigrationHistoriesSetTheirMatrices()
        Dim island As New CMigrationHistory
        island.MakeMigEvoHist_IslandModel(3, 10, 5, 100, 0.2, 0.001, "IAM")
        Assert.Equal(0.05, island.M(0, 4), 12)
        Assert.Equal(0.05, island.M(3, 1), 12)
        Assert.Equal(0.8, island.M(2, 2), 12)
        Assert.Equal(New Integer() {10, 10, 10, 10, 10}, island.NGenesPerSample)
        Dim linear As New CMigrationHistory
        linear.MakeMigEvoHist_LinearSteppingStones(3, 10, 3, 100, 0.01, 0.001, "IAM")
        Assert.Equal(New Double() {0, 0.01, 0, 0.01, 0, 0.01, 0, 0.01, 0}, linear.M.Cast(Of Double)().ToArray())
        ' 3 x 3 grid numbered row by row: only pops one step apart in a row or column exchange.
        Dim grid As New CMigrationHistory
        grid.MakeMigEvoHist_GridSteppingStones(3, 10, 9, 100, 0.01, 0.001, "IAM")
        For i As Integer = 0 To 8
            For j As Integer = 0 To 8
                Dim steps As Integer = Math.Abs(i \ 3 - j \ 3) + Math.Abs(i Mod 3 - j Mod 3)
                Assert.Equal(If(steps = 1, 0.01, 0), grid.M(i, j))
            Next
        Next
        Dim arbitrary As New CMigrationHistory
        arbitrary.MakeMigEvoHist_ArbitraryMigrationMatrix(3, 10, 2, 100, {{0.9, 0.1}, {0.2, 0.8}}, 0.001, "SSM")
        Assert.Equal(New Double() {0.9, 0.1, 0.2, 0.8}, arbitrary.M.Cast(Of Double)().ToArray())
    End Sub

    <Fact>
    Public Sub GeneTreeRootTimesMatchTheory()
        ' Two genes in one population of Ne 100 meet after 2 Ne = 200 generations on average.
        RandomNumbers.objRandom = New Random(1)
        Dim mh As CMigrationHistory = OnePop(100, 2, 0.001, "IAM")
        Assert.InRange(MeanRootTime(2000, Sub(t) t.NewCoalescentTree_Migration(mh)), 185, 215)
        ' One gene in each of two populations of Ne 100 split 500 generations ago: 500 + 200.
        Dim ih As New CIsolationHistory
        ih.MakeIsoHist_PerfectBifurcatingTree(2, 100, 1, 1, "IAM", 0.001, 500)
        Assert.InRange(MeanRootTime(2000, Sub(t) t.NewCoalescentTree_Isolation(ih)), 685, 715)
    End Sub

    <Fact>
    Public Sub MutationsMatchTheory()
        ' Ne 1000 and u 2.5e-4 give theta = 4 Ne u = 1: under IAM a pair is identical with chance
        ' 1 / (1 + theta) = 0.5; under SSM the squared difference in steps has mean theta = 1.
        RandomNumbers.objRandom = New Random(2)
        Dim mh As CMigrationHistory = OnePop(1000, 2, 0.00025, "IAM")
        Dim same, squares As Double
        For r As Integer = 1 To 2000
            Dim t As New CGeneTree
            t.NewCoalescentTree_Migration(mh)
            t.MutateIAM(0.00025)
            If t.GeneticIDs(0) = t.GeneticIDs(1) Then same += 1
            t.MutateSSM(0.00025)
            squares += (t.GeneticIDs(0) - t.GeneticIDs(1)) ^ 2
        Next
        Assert.InRange(same / 2000, 0.46, 0.54)
        Assert.InRange(squares / 2000, 0.8, 1.2)
        ' MutateK_IAM gives exactly k alleles, renumbered 0 to k-1; shuffling keeps each sample's genes.
        Dim mh20 As CMigrationHistory = OnePop(1000, 20, 0.00025, "K_IAM")
        For r As Integer = 1 To 50
            Dim t As New CGeneTree
            t.NewCoalescentTree_Migration(mh20)
            t.MutateK_IAM(5)
            Assert.Equal(5, t.NAllelesAtTreeTips())
            Assert.Equal(5, t.RenumberTreeTips())
            Dim before() As Integer = t.GeneticIDs.Take(20).ToArray()
            t.RandomizeGeneticIDs({12, 8})
            Assert.Equal(before.Take(12).OrderBy(Function(g) g), t.GeneticIDs.Take(12).OrderBy(Function(g) g))
            Assert.Equal(before.Skip(12).OrderBy(Function(g) g), t.GeneticIDs.Skip(12).Take(8).OrderBy(Function(g) g))
        Next
    End Sub

    <Fact>
    Public Sub TreeOutputsDescribeTheTree()
        Dim t As CGeneTree = ThreeTipTree()
        Assert.Equal("(2:3.0000,(0:1.0000,1:1.0000):2.0000)", t.NewickString())
        Assert.Equal(3, t.MostRecentCommonAncestor(0, 1))
        Assert.Equal(4, t.MostRecentCommonAncestor(1, 2))
        Dim d(,) As Double = t.DistanceMatrixTree()
        Assert.Equal({2.0, 6.0, 6.0}, {d(0, 1), d(0, 2), d(2, 1)})
        Assert.Equal("((0:1, 1:1):2.5, 2:2.5)", t.NJTreeNexusString(d))
    End Sub

    <Fact>
    Public Sub SimulatedGenotypesMatchTheory()
        ' Within a sample, two genes share their allele with chance 1 / (1 + theta) = 0.5 under
        ' both histories (theta = 1); 300 loci of 10 genes give a standard error near 0.02.
        RandomNumbers.objRandom = New Random(3)
        Dim mig As New CGenotypesInSamples
        mig.SimulateCoalescentData_Migration(OnePop(1000, 10, 0.00025, "IAM", 300))
        Assert.InRange(Identity(mig.AlleleCounts, 0, 10), 0.42, 0.58)
        Dim ih As New CIsolationHistory
        ih.MakeIsoHist_PerfectBifurcatingTree(2, 1000, 300, 10, "IAM", 0.00025, 500)
        Dim iso As New CGenotypesCoalescent
        iso.SimulateIsolationData(ih)
        Assert.InRange(Identity(iso.AlleleCounts, 0, 10), 0.42, 0.58)
        Assert.InRange(Identity(iso.AlleleCounts, 1, 10), 0.42, 0.58)
    End Sub

    ' ---- Faults ----

    <Fact>
    Public Sub NJTreeSplitsTheLastBranchInHalf()
        Dim d(,) As Double = {{0, 3, 6, 4}, {3, 0, 7, 5}, {6, 7, 0, 4}, {4, 5, 4, 0}}
        Assert.Equal("((0:1, 1:2):1, (2:3, 3:1):1)", New CGeneTree().NJTreeNexusString(d))
    End Sub

    <Fact>
    Public Sub DistanceMatrixTreeHasAZeroDiagonal()
        Dim d(,) As Double = ThreeTipTree().DistanceMatrixTree()
        Assert.Equal({0.0, 0.0, 0.0}, {d(0, 0), d(1, 1), d(2, 2)})
    End Sub

    <Fact>
    Public Sub MigrationTreeTipsStartAtTimeZero()
        RandomNumbers.objRandom = New Random(4)
        Dim t As New CGeneTree
        t.NewCoalescentTree_Migration(OnePop(100, 3, 0.001, "IAM"))
        Assert.Equal({0.0, 0.0, 0.0}, t.Times.Take(3))
    End Sub

    <Fact>
    Public Sub MigrantLineagesMoveToTheSourcePopulation()
        ' M(0, 1) = 0.1: a lineage in pop 0 moves back to pop 1 after 10 generations and then
        ' meets the other in pop 1 (Ne 1000) after 2000 more.
        RandomNumbers.objRandom = New Random(5)
        Dim oneWay As New CMigrationHistory
        oneWay.MakeMigEvoHist_ArbitraryMigrationMatrix(1, 1, 2, 100, {{0, 0.1}, {0, 0}}, 0.001, "IAM")
        oneWay.Ne(1) = 1000
        Assert.InRange(MeanRootTime(2000, Sub(t) t.NewCoalescentTree_Migration(oneWay)), 1870, 2150)
        ' Symmetric m = 0.001 and two genes in pop 0 (Ne 100, pop 1 Ne 1000): the expected time,
        ' from the three states (both in 0, one each, both in 1), is 625.
        Dim both As New CMigrationHistory
        both.MakeMigEvoHist_ArbitraryMigrationMatrix(1, 2, 2, 100, {{0, 0.001}, {0.001, 0}}, 0.001, "IAM")
        both.Ne(1) = 1000
        both.NGenesPerSample(1) = 0
        Assert.InRange(MeanRootTime(2000, Sub(t) t.NewCoalescentTree_Migration(both)), 550, 700)
    End Sub

    <Fact>
    Public Sub MigrationGenotypesHoldOnlySampledIndividuals()
        RandomNumbers.objRandom = New Random(6)
        Dim g As New CGenotypesCoalescent
        g.SimulateMigrationData(OnePop(1000, 10, 0.00025, "IAM", 2))
        Assert.Equal(5, g.Genotypes.GetLength(1))
    End Sub

    <Fact>
    Public Sub OddGeneCountsKeepEachSampleToItsOwnTips()
        ' 7 genes give 3 individuals and a gene copy that is counted but in no genotype; the next
        ' sample starts at its own tips, so every sample's frequencies sum to 1.
        RandomNumbers.objRandom = New Random(7)
        Dim mh As New CMigrationHistory
        mh.MakeMigEvoHist_IslandModel(3, 7, 2, 100, 0.01, 0.001, "IAM")
        mh.NGenesPerSample(1) = 4
        Dim mig As New CGenotypesCoalescent
        mig.SimulateMigrationData(mh)
        Dim ih As New CIsolationHistory
        ih.MakeIsoHist_PerfectBifurcatingTree(2, 100, 3, 9, "IAM", 0.001, 100)
        Dim iso As New CGenotypesCoalescent
        iso.SimulateIsolationData(ih)
        For Each g As CGenotypesCoalescent In {mig, iso}
            For pop As Integer = 0 To 1
                For locus As Integer = 0 To 2
                    Dim sum As Double = 0
                    For a As Integer = 0 To g.NAlleles(locus) - 1
                        sum += g.AlleleFrequencies(pop, locus, a)
                    Next
                    Assert.Equal(1.0, sum, 10)
                Next
            Next
        Next
        Assert.Equal({3, 2}, mig.NIndsPerPop)
    End Sub

    <Fact>
    Public Sub LadderTreeKeepsTheGivenSampleSizes()
        Dim four As New CIsolationHistory
        four.MakeIsoHist_PerfectLadderTree(4, 100, 2, 10, "IAM", 0.001, 100, 200, 300)
        Assert.Equal(New Integer() {10, 10, 10, 10}, four.SampleSizes)
        Dim three As New CIsolationHistory
        three.MakeIsoHist_PerfectLadderTree(3, 100, 2, 6, "IAM", 0.001, 100, 200)
        Assert.Equal(New Integer() {6, 6, 6}, three.SampleSizes)
    End Sub

    <Fact>
    Public Sub EvhFileFillsTheHistory()
        Dim mh As New CMigrationHistory
        Dim nClosed As Integer
        Dim ok As Boolean = WithMessagesClosed(Function() mh.ReadMigrationEvolutionaryHistoryFromFile(TempFile(EvhFile)), nClosed)
        Assert.True(ok)
        Assert.Equal(0, nClosed)
        Assert.Equal({"test", "IAM"}, {mh.ID, mh.MutationModel})
        Assert.Equal({2, 5}, {mh.NSamples, mh.NLoci})
        Assert.Equal(0.0001, mh.u, 12)
        Assert.Equal({20, 20}, mh.NGenesPerSample)
        Assert.Equal({1000, 500}, mh.Ne)
    End Sub

End Class
