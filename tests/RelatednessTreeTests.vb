''' <summary>
''' Relatedness, hierarchies, distance matrices and trees (issue 7): one test per job, then one per
''' mended fault or gap.
''' </summary>
Public Class RelatednessTreeTests

    ' The documented example of DistanceMatrix.ReadMatrixFromTextFile: i + 1 values in row i.
    Private Const LakeMatrix As String = "Distance between Lake composites" & vbLf &
        "Aniakchak             0.0000" & vbLf &
        "Arolik                0.0000    0.0000" & vbLf &
        "Becharof              0.0249    0.0388    0.0000" & vbLf &
        "Chalek                0.1106    0.0970    0.1074    0.0000" & vbLf

    ' AB 3, AC 9, AD 10, BC 10, BD 11, CD 7: the tree ((A:1, B:2), (C:3, D:4)) with an inner edge of 5.
    Private Shared ReadOnly Additive As Double(,) = {{0, 3, 9, 10}, {3, 0, 10, 11}, {9, 10, 0, 7}, {10, 11, 7, 0}}

    ''' <summary>
    ''' Names the four rows A to D so tests can build a tree straight from a matrix.
    ''' </summary>
    Private Shared Function Tree(ByVal D As Double(,)) As UnrootedTree
        Dim t As New UnrootedTree
        t.UseDataFromArrays({"A", "B", "C", "D"}, D)
        Return t
    End Function

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub Job1_ParentageExclusion()
        ' The two genotypes share no allele, so the pair is excluded.
        Assert.False(ParentagePairPossible(1, 2, 3, 4))
        Assert.True(ParentagePairPossible(1, 2, 2, 3))
        ' mother (1,2), offspring (2,3), dad (3,4) fits; with dad (4,5) the 3 has no source.
        Assert.True(ParentageTripletPossible(1, 2, 2, 3, 3, 4))
        Assert.False(ParentageTripletPossible(1, 2, 2, 3, 4, 5))
        Assert.True(ParentageTripletPossible(1, 2, -1, 3, 4, 5)) ' a missing offspring allele excludes nothing
    End Sub

    <Fact>
    Public Sub Job2_SharedAllelesAndSimilarity()
        ' The pairs have allele 2 in common, and that is the value returned.
        Assert.Equal(2, AlleleShared(1, 2, 2, 3))
        Assert.Equal(1, CInt(NAllelesShared(1, 1, 1, 2)))
        ' The order of alleles within a genotype does not matter.
        Assert.Equal(2, CInt(NAllelesShared(1, 2, 2, 1)))
        Assert.Equal(1, NAllelesSharedBetweenGenotypes(1, 1, 1, 2))
        Assert.Equal(2, NMismatchesBetweenGenotypes(1, 2, 3, 4))
        ' Of the four allele pairings 1-1, 1-3, 2-1 and 2-3, only one matches.
        Assert.Equal(0.25, AlleleSharingIndex(1, 2, 1, 3))
        Assert.Equal(0.75, SimilarityIndex(1, 1, 1, 2))
        Assert.Equal(1.0, PAllelesShared(2, 1, 2, 2, 1))
        Assert.Equal(0.0, PAllelesShared(1, 1, 2, 3, 4))
        Assert.Equal(6, GenotypeCase(1, 2, 2, 3))
        Assert.Equal(9, GenotypeCaseOrdered(1, 2, 3, 4))
    End Sub

    <Fact>
    Public Sub Job3_RelationshipLikelihoods()
        ' 2·0.1·0.2 for the offspring, times ½·0.3, gives 0.006.
        Assert.Equal(0.006, ProbGenotypesInRelatives("PARENTOFFSPRING", 1, 2, 1, 3, 0.1, 0.2, 0.1, 0.3), 10)
        ' The two genotypes are independent: (2·0.1·0.2)·(2·0.3·0.4) = 0.04 × 0.24 = 0.0096.
        Assert.Equal(0.0096, ProbGenotypesInRelatives("UNRELATED", 1, 2, 3, 4, 0.1, 0.2, 0.3, 0.4), 10)
        Assert.Equal(1.0, LikelihoodDeltaOneLocus_NoInbreeding({0, 1, 0}, -1, 2, 1, 3, 0.1, 0.2, 0.1, 0.3))
        ' Each parent passes on the needed allele with a chance of ½.
        Assert.Equal(0.25, TransmissionProbability(1, 2, 1, 3, 2, 3))
        ' parent (1,2), offspring (2,3): 1/2 for the 2, times the frequency 0.3 of the 3.
        Assert.Equal(0.15, TransmissionProbability_OneParentUnknown(1, 2, 2, 3, 0.2, 0.3), 10)
    End Sub

    <Fact>
    Public Sub Job4_ErrorModelAndDrift()
        Assert.Equal(0.57236, PObsGenotypeFromLatent_Wang(1, 2, 1, 2, 4, 0.25, 0.03), 10)
        RandomNumbers.objRandom = New Random(7)
        Dim freqs As Double() = {0.25, 0.75}
        GeneticDrift(freqs, 2000)
        ' After drift the frequencies must still sum to 1.
        Assert.Equal(1.0, freqs(0) + freqs(1), 10)
        Assert.InRange(freqs(0), 0.25 - 0.03, 0.25 + 0.03) ' 3 standard errors of 2000 draws
    End Sub

    <Fact>
    Public Sub Job5_Hierarchy()
        Dim h As New Hierarchy
        Dim ids As String() = {"P1", "P2", "P3", "P4"}
        ' The header names the levels, and each row gives a population followed by its containers
        ' going up.
        Assert.True(h.OpenHierarchyFile(ids, TempFile("pop region super" & vbLf & "P1 R1 S1" & vbLf & "P2 R1 S1" & vbLf & "P3 R2 S1" & vbLf & "P4 R3 S2" & vbLf)))
        ' The top level is listed first, with 3 more spaces of indent per level down.
        Assert.Equal(String.Join(vbNewLine, "S1", "   R1", "      P1", "      P2", "   R2", "      P3", "S2", "   R3", "      P4"), h.HierarchyToString())
        ' Level 1, zero-based index 2, is R3, and its block comes with its contents.
        Assert.Equal("   R3" & vbNewLine & "      P4" & vbNewLine, h.TaxonString(1, 2))
        Assert.Equal(1, h.Containers(0, 2, 1)) ' P3 in R2
        Assert.Equal(1, h.Containers(1, 2, 2)) ' R3 in S2
        RandomNumbers.objRandom = New Random(7)
        Dim picked As Integer() = h.SelectSamplesFromHierarchy({1, 1}) ' one region per super, one sample per region
        Assert.Equal(2, picked.Length)
        Assert.InRange(picked(0), 0, 2)
        ' S2 holds only R3, which holds only P4 (index 3), so that pick is forced.
        Assert.Equal(3, picked(1))
    End Sub

    <Fact>
    Public Sub Job6_DistanceMatrices()
        Dim t As New UnrootedTree
        Dim nClosed As Integer
        ' A count of zero shows the read raised no messages.
        Assert.True(WithMessagesClosed(Function() t.ReadDistanceMatrixFromFile(TempFile(LakeMatrix)), nClosed))
        Assert.Equal(0, nClosed)
        Assert.Equal("Distance between Lake composites", t.Title)
        ' Names are padded to the longest one, Aniakchak at 9 characters, and the full square
        ' matrix is written.
        Assert.EndsWith("Chalek   " & vbTab & "0.1106" & vbTab & "0.0970" & vbTab & "0.1074" & vbTab & "0.0000", t.DistanceMatrixToString())
        t = New UnrootedTree
        t.ReadExampleDataSwofford()
        Assert.StartsWith("Bsu" & vbTab & "0.0000" & vbTab & "0.1715" & vbTab & "0.2147", t.DistanceMatrixToString())
    End Sub

    <Fact>
    Public Sub Job7_TreesFromDistances()
        Dim t As UnrootedTree = Tree(Additive)
        ' The matrix is additive, so NJ fits it exactly and R² is 1.
        t.MakeTreeNJ()
        Dim fitted As Double(,) = t.FittedDistances()
        For i As Integer = 0 To 3
            For j As Integer = 0 To 3
                Assert.Equal(Additive(i, j), fitted(i, j), 10)
            Next
        Next
        Assert.Equal(1.0, t.RSquared(), 10)
        Assert.EndsWith("R Squared = 1.000", t.ObsVsFittedDistances_ToString())
        Dim path As String = TempFile("")
        t.MakeTreeViewFile(path)
        Dim text As String = File.ReadAllText(path)
        Assert.Contains(vbTab & "0" & vbTab & "A,", text)
        ' Tips are numbered from 0, and the inner edge of 5 is split 2.5 on each side of the root.
        Assert.Contains("UTREE * Unknown_distance = ((0:1, 1:2):2.5, (2:3, 3:4):2.5);", text)

        t = Tree({{0, 2, 6, 6}, {2, 0, 6, 6}, {6, 6, 0, 4}, {6, 6, 4, 0}})
        ' UPGMA joins A-B at height 1 and C-D at 2, then the two pairs at 3, which leaves edges of
        ' 2 and 1 above the pairs.
        t.MakeTreeUPGMA()
        path = TempFile("")
        t.MakeTreeViewFile(path)
        Assert.Contains("= ((0:1, 1:1):2, (2:2, 3:2):1);", File.ReadAllText(path))

        t = New UnrootedTree
        t.ReadExampleDataSwofford()
        t.MakeTreeNJ()
        ' The Swofford data are not additive, so the fit falls short of 1.
        Assert.Equal(0.97721, t.RSquared(), 5)
    End Sub

    ' ---------------------------------------------------------------- faults and gaps

    <Fact>
    Public Sub Fault_DistanceMatrixReadsTheDocumentedRowsWithTheirDiagonal()
        Dim m As New DistanceMatrix
        Dim nClosed As Integer
        Assert.True(WithMessagesClosed(Function() m.ReadMatrixFromTextFile(TempFile(LakeMatrix)), nClosed))
        Assert.Equal(0, nClosed)
        Assert.Equal(4, m.NPops)
        ' The lower triangle is mirrored into the upper one.
        Assert.Equal(0.1106, m.D(3, 0))
        Assert.Equal(0.1106, m.D(0, 3))
        Assert.Equal(0.1074, m.D(3, 2))
        Assert.Equal(0.1074, m.D(2, 3))
    End Sub

    <Fact>
    Public Sub Gap_WriteDistancesToMEGADistanceFile()
        Dim m As New DistanceMatrix
        WithMessagesClosed(Function() m.ReadMatrixFromTextFile(TempFile(LakeMatrix)))
        Dim path As String = TempFile("")
        m.WriteDistancesToMEGADistanceFile(path)
        Dim lines As String() = File.ReadAllLines(path).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToArray()
        ' The lower-left form drops the diagonal, so row i lists i values and the first row is
        ' omitted.
        Assert.Equal({"#mega", "!Title Distance between Lake composites;",
                      "!Format DataType=Distance DataFormat=LowerLeft NTaxa=4;",
                      "#Aniakchak", "#Arolik", "#Becharof", "#Chalek",
                      "0.0000", "0.0249 0.0388", "0.1106 0.0970 0.1074"}, lines)
    End Sub

    <Fact>
    Public Sub Gap_LODParentage()
        ' offspring (1,2), parent (1,3): 0.006 as parent and offspring, 0.0024 unrelated.
        Assert.Equal(Math.Log10(2.5), LODParentage(1, 2, 1, 3, 0.1, 0.2, 0.1, 0.3), 10)
        ' With no shared allele the parent-offspring probability is 0, and log10(0) is negative
        ' infinity.
        Assert.Equal(Double.NegativeInfinity, LODParentage(1, 2, 3, 4, 0.1, 0.2, 0.3, 0.4))
    End Sub

    <Fact>
    Public Sub Fault_HierarchyContainersOfLevel2()
        Dim h As New Hierarchy
        Dim ids As String() = {"P1", "P2", "P3", "P4", "P5", "P6"}
        Assert.True(h.OpenHierarchyFile(ids, TempFile("pop sub region super" & vbLf & "P1 U1 R1 S1" & vbLf & "P2 U1 R1 S1" & vbLf &
            "P3 U2 R1 S1" & vbLf & "P4 U3 R2 S1" & vbLf & "P5 U4 R3 S2" & vbLf & "P6 U5 R3 S2" & vbLf)))
        Assert.Equal(2, h.Containers(2, 2, 2)) ' R3 ...
        Assert.Equal(1, h.Containers(2, 2, 3)) ' ... in S2
        Assert.Equal(0, h.Containers(2, 1, 3)) ' R2 in S1
    End Sub

    <Fact>
    Public Sub Fault_NJTreeNexusStringHalvesTheLastEdge()
        Dim d As Double(,) = {{0, 3, 5, 3}, {3, 0, 6, 4}, {5, 6, 0, 4}, {3, 4, 4, 0}}
        ' AB + CD = 7 and AC + BD = AD + BC = 9, so the inner edge is (9 - 7) / 2 = 1, which is
        ' written as 0.5 on each side. The tips are then A 1, B 2, C 3, D 1.
        Assert.Equal("((0:1, 1:2):0.5, (2:3, 3:1):0.5)", NJTreeNexusString(d))
    End Sub

End Class
