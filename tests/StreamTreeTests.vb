''' <summary>
''' Checks CStreamTree against a hand-built additive file and a simulated ten-sample tree, through
''' its branch estimates and its network array.
''' </summary>
Public Class StreamTreeTests

    ''' <summary>
    ''' Each data line gives two samples, their distance and the sections on their path. With
    ''' sections 1 to 5 set to 0.1 to 0.5, A C is 0.1 + 0.3 + 0.4 = 0.8.
    ''' </summary>
    Public Const AdditiveFile As String =
        "TITLE = Branching test, 4 samples" & vbLf &
        "SAMPLES = A, B, C, D" & vbLf &
        "NSECTIONS = 5" & vbLf &
        "A B 0.3 1 2" & vbLf &
        "A C 0.8 1 3 4" & vbLf &
        "A D 0.9 1 3 5" & vbLf &
        "B C 0.9 2 3 4" & vbLf &
        "B D 1.0 2 3 5" & vbLf &
        "C D 0.9 4 5" & vbLf

    <Fact>
    Public Sub AdditiveFileGivesBackItsSectionLengths()
        Dim st As New CStreamTree
        Assert.True(st.OpenDataFile_BranchListFormat(TempFile(AdditiveFile)))
        Dim b() As Double = st.EstimateBranchLengths()
        For i As Integer = 0 To 4
            Assert.Equal(0.1 * (i + 1), b(i), 6)
        Next
        Assert.Equal(1.0, st.RSquared(b), 6)
    End Sub

    <Fact>
    Public Sub SimulatedTenSampleTreeIsATree()
        ' On a tree the sections between two samples are those on just one of their paths from A.
        RandomNumbers.objRandom = New Random(1)
        Dim st As New CStreamTree
        st.MakeSimulatedStreamTree()
        ' Rows 0 to 8 hold the paths from A, so the pair rows start at 9.
        Dim row As Integer = 9
        For i As Integer = 1 To 9
            For j As Integer = i + 1 To 9
                For k As Integer = 0 To 13
                    Assert.Equal(st.NetworkArray(i - 1, k) Xor st.NetworkArray(j - 1, k), st.NetworkArray(row, k))
                Next
                row += 1
            Next
        Next
    End Sub

End Class
