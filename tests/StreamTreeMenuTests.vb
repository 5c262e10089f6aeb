''' <summary>
''' The StreamTree menu jobs, run through the same classes and calls the window joins them with.
''' </summary>
Public Class StreamTreeMenuTests

    ' Same branching as StreamTreeTests.AdditiveFile; least squares puts -0.15 on section 3, and the
    ' exact non-negative fit is 0.2, 0.2, 0, 0.25, 0.35 with a sum of squares of 0.03 (R squared 0.5).
    Private Const NegativeSectionFile As String =
        "TITLE = Negative section, 4 samples" & vbLf &
        "SAMPLES = A, B, C, D" & vbLf &
        "NSECTIONS = 5" & vbLf &
        "A B 0.5 1 2" & vbLf &
        "A C 0.4 1 3 4" & vbLf &
        "A D 0.5 1 3 5" & vbLf &
        "B C 0.4 2 3 4" & vbLf &
        "B D 0.5 2 3 5" & vbLf &
        "C D 0.7 4 5" & vbLf

    <Fact>
    Public Sub OpenReadsAValidFileAndRefusesAnUnknownSample()
        Dim st As New CStreamTree
        Assert.True(st.OpenDataFile_BranchListFormat(TempFile(StreamTreeTests.AdditiveFile)))
        Assert.StartsWith("Branching test, 4 samples", st.NetworkToString())
        ' The network text ends with the last pair and its section numbers, tab-separated.
        Assert.EndsWith("C D " & vbTab & "4" & vbTab & "5", st.NetworkToString())

        ' E is not among the listed samples, so the open should fail after showing one message.
        Dim bad As String = StreamTreeTests.AdditiveFile.Replace("C D 0.9", "C E 0.9")
        Dim nClosed As Integer
        ' WithMessagesClosed closes the message box so the failing open can return in a headless
        ' run.
        Assert.False(WithMessagesClosed(Function() New CStreamTree().OpenDataFile_BranchListFormat(TempFile(bad)), nClosed))
        Assert.Equal(1, nClosed)
    End Sub

    <Fact>
    Public Sub OpenShowsTheFileNameOfASlashPath()
        Dim path As String = TempFile(StreamTreeTests.AdditiveFile)
        Dim st As New CStreamTree
        Assert.True(st.OpenDataFile_BranchListFormat(path))
        ' FileName keeps only the name part of the full temp path.
        Assert.Equal(System.IO.Path.GetFileName(path), st.FileName)
    End Sub

    <Fact>
    Public Sub ConstructStreamTreeKeepsSectionsNonNegative()
        ' A fixed seed makes draws from the shared generator repeat from run to run.
        RandomNumbers.objRandom = New Random(1)
        Dim st As New CStreamTree
        Assert.True(st.OpenDataFile_BranchListFormat(TempFile(NegativeSectionFile)))
        Dim y() As Double = st.EstimateBranchLengths()
        Dim fitted() As Double = st.GeneticDistancesFitted(y)
        Dim ss As Double = 0
        ' Six rows, one for each pair of the four samples.
        For i As Integer = 0 To 5
            ss += (fitted(i) - st.DObs(i)) ^ 2
        Next
        Assert.All(y, Sub(b) Assert.True(b >= 0))
        ' The small margin allows for rounding above the exact non-negative optimum of 0.03.
        Assert.True(ss <= 0.03 + 0.000000001, "sum of squares " & ss)
        ' The observed mean is 0.5 and the total sum of squares 0.06, so R squared is 1 -
        ' 0.03/0.06 = 0.5.
        Assert.Equal(0.5, st.RSquared(y), 6)
    End Sub

    <Fact>
    Public Sub NJTreeViewFileHoldsEachBranchOnce()
        Dim st As New CStreamTree
        ' These distances fit a tree with tip branches 1, 2, 3, 4 and an inner branch of 5: A C =
        ' 1 + 5 + 3 = 9.
        Assert.True(st.OpenDataFile_BranchListFormat(TempFile(
            "TITLE = NJ" & vbLf & "SAMPLES = A, B, C, D" & vbLf & "NSECTIONS = 5" & vbLf &
            "A B 3 1 2" & vbLf & "A C 9 1 5 3" & vbLf & "A D 10 1 5 4" & vbLf &
            "B C 10 2 5 3" & vbLf & "B D 11 2 5 4" & vbLf & "C D 7 3 4" & vbLf)))
        ' The empty temp file only supplies a name for MakeTreeViewFile to write to.
        Dim tname As String = TempFile("")
        Dim t As New UnrootedTree
        t.UseDataFromArrays(st.SampleIDs, st.GeneticDistanceMatrix())
        t.MakeTreeNJ()
        t.MakeTreeViewFile(tname)
        Dim text As String = File.ReadAllText(tname)
        Assert.Contains(vbTab & "3" & vbTab & "D", text)
        ' Neighbour joining recovers the tips 1 to 4 and splits the inner 5 evenly, 2.5 on each
        ' side of the root.
        Assert.Contains("UTREE * Unknown_distance = ((0:1, 1:2):2.5, (2:3, 3:4):2.5);", text)
    End Sub

    <Fact>
    Public Sub NJObsVsFittedFitsAdditiveDataExactly()
        Dim st As New CStreamTree
        Assert.True(st.OpenDataFile_BranchListFormat(TempFile(StreamTreeTests.AdditiveFile)))
        Dim t As New UnrootedTree
        t.UseDataFromArrays(st.SampleIDs, st.GeneticDistanceMatrix)
        t.MakeTreeNJ()
        Dim s As String = t.ObsVsFittedDistances_ToString()
        Assert.Contains("A" & vbTab & "D" & vbTab & "0.9000" & vbTab & "0.9000", s)
        Assert.EndsWith("R Squared = 1.000", s)
    End Sub

    <Fact>
    Public Sub GenepopFileGivesPairwiseTheta()
        Dim g As New CGenotypesInSamples
        ' Each individual carries two two-digit allele codes at the one locus, and the samples
        ' mirror each other: mostly 01 against mostly 02.
        Assert.True(g.ReadGENEPOPFile(TempFile(
            "Two samples, one locus" & vbLf & "Loc1" & vbLf &
            "POP" & vbLf & "n1, 0101" & vbLf & "n2, 0101" & vbLf & "n3, 0101" & vbLf & "n4, 0102" & vbLf &
            "POP" & vbLf & "s1, 0202" & vbLf & "s2, 0202" & vbLf & "s3, 0202" & vbLf & "s4, 0102" & vbLf)))
        Assert.Equal(2, g.NPops)
        Assert.Equal(0.68, g.ThetaWCPairwise()(0, 1), 6)
    End Sub

End Class
