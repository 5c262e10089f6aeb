Public Module Phylogeny
    ''' <summary>
    ''' Needs at least two taxa. With exactly two, the joining loop is skipped and only the final
    ''' join runs. dij itself is never written.
    ''' </summary>
    Function NJTreeNexusString(ByRef dij(,) As Double) As String
        'dij() is a matrix of distances between n taxa.
        'The matrix may have any structure, but the distances must be symmetric
        '   (dij = dji, dii = 0)

        'The aim is to produce a rooted Nexus tree, following the neighbor joining algorithm of
        '   Saitou, N. and Nei, M. (1987) Mol. Biol. Evol. 4:406-425.
        'The resulting tree will be represented as a Nexus string.

        Dim n, z As Integer

        Dim nTaxa As Integer

        n = UBound(dij, 1) + 1 'n = the current number of taxa, including combined OTU's

        'First, initialize the taxa x taxa matrix.
        nTaxa = n 'ntaxa is the original number of taxa; n will change with each iteration.
        Dim Dij2(nTaxa - 1, nTaxa - 1) As Object 'we need an object variable so added terms
        'may be null strings.
        Dim i, j, k, c As Integer
        Dim dijtot() As Object 'Again, we need an object variable so added terms will be
        'null strings.
        Dim dijt, dijm As Double
        Dim dijmin As Double
        Dim imin, jmin As Integer
        Dim iNew, jNew As Integer
        Dim NewName As String
        Dim dij3(,) As Double
        Dim a, b As Integer
        Dim d As Double

        ' Only the upper triangle of dij is read and mirrored, so the lower triangle is ignored.
        ' The diagonal stays Nothing, which late-bound arithmetic treats as zero.
        For i = 0 To nTaxa - 1
            For j = i + 1 To nTaxa - 1
                Dij2(i, j) = dij(i, j)
                Dij2(j, i) = dij(i, j)
            Next
        Next

        Dim Names(nTaxa - 1) As String
        For b = 0 To nTaxa - 1
            ' Names are the indices as strings, so the comparisons below are text comparisons and
            ' "10" sorts before "9".
            Names(b) = b
        Next

        'Second, use the neighbor-joining algorithm to repeatedly combine pairs of OTU's.
        'The procedure halts when the next-to-last OTU's are combined into a single OTU,
        'since the procedure for such groups does not work as well.
        For c = 0 To nTaxa - 3
            ' ReDim clears the row sums each pass, so they restart from Nothing (zero).
            ReDim dijtot(n - 1)
            For i = 0 To n - 1
                If Dij2(i, i) <> 0 Then Err.Raise(9999)
                For j = 0 To n - 1
                    dijtot(i) += Dij2(i, j)
                Next
            Next

            Dim qdist(n - 1, n - 1) As Double
            ' Q values can be negative. A pair is picked only if its Q falls below the sentinel.
            dijmin = 9999 '+-9999 is used as a null value for all reals
            'since the shortest distance between combined OTU's will be less than 9999.
            For i = 0 To n - 1
                For j = i + 1 To n - 1
                    ' Inside this loop n is at least 3, so n - 2 is never zero.
                    qdist(i, j) = Dij2(i, j) - (dijtot(i) + dijtot(j)) / (n - 2)
                    If qdist(i, j) < dijmin Then
                        imin = i
                        jmin = j
                        dijmin = qdist(i, j)
                    End If
                Next
            Next
            If dijmin = 9999 Then Err.Raise(9999, , "Can't find minimum rate selected distance.")
            ' Branch from imin to the new node. For example, d = 4, row sums 10 and 6, n = 4 gives
            ' 2 + 4/4 = 3, which leaves 1 for jmin.
            dijm = Dij2(imin, jmin) / 2 + (dijtot(imin) - dijtot(jmin)) / (2 * (n - 2))
            dijt = Dij2(imin, jmin) - dijm

            ' The child with the smaller name is written first, and each child keeps its own
            ' branch length.
            If Names(imin) < Names(jmin) Then
                NewName = "(" & Names(imin)
                NewName = NewName & ":" & dijm
                NewName = NewName & ", " & Names(jmin)
                NewName = NewName & ":" & dijt
                NewName = NewName & ")"
            Else
                NewName = "(" & Names(jmin) & ":"
                NewName = NewName & dijt & ", "
                NewName = NewName & Names(imin)
                NewName = NewName & ":" & dijm
                NewName = NewName & ")"
            End If

            ' The new node is appended as the last index, so imin and jmin still point at their
            ' old rows in dij3.
            n = n + 1
            ReDim Preserve Names(n - 1)
            Names(n - 1) = NewName

            ReDim dij3(n - 1, n - 1) 'imin and jmin are the OTU's that are combined in each iteration.

            For i = 0 To n - 2
                For j = 0 To n - 2
                    dij3(i, j) = Dij2(i, j)
                Next j
            Next i
            For k = 0 To n - 2
                ' Distance from k to the new node. For example, d(imin,k) = 5, d(jmin,k) = 7,
                ' d(imin,jmin) = 4 gives 4.
                dij3(k, n - 1) = (dij3(imin, k) + dij3(jmin, k) - dij3(imin, jmin)) / 2
                dij3(n - 1, k) = dij3(k, n - 1)
            Next k
            ' The higher index is shifted out first, so the lower index still refers to its
            ' original entry.
            If imin > jmin Then
                For z = imin To n - 2
                    Names(z) = Names(z + 1)
                Next
                For z = jmin To n - 3
                    Names(z) = Names(z + 1)
                Next
            Else
                For z = jmin To n - 2
                    Names(z) = Names(z + 1)
                Next
                For z = imin To n - 3
                    Names(z) = Names(z + 1)
                Next
            End If
            ReDim Preserve Names(n - 1)

            ' n now counts the surviving OTUs. Names past index n - 1 are stale and get trimmed or
            ' overwritten on the next append.
            n = n - 2

            ReDim Dij2(n - 1, n - 1)
            iNew = 0
            jNew = 0
            ' n + 1 is the last old index. Rows and columns imin and jmin are skipped, so the new
            ' node stays last.
            For a = 0 To n + 1
                If a = imin Or a = jmin Then GoTo Next_a
                iNew += 1
                jNew = 0
                For b = 0 To n + 1
                    If b = imin Or b = jmin Then GoTo Next_b
                    jNew += 1
                    Dij2(iNew - 1, jNew - 1) = dij3(a, b)
Next_b:          Next
Next_a:      Next
        Next
        ' The last two OTUs are joined by the remaining distance: each gets half of it, d.
        d = Dij2(0, 1) / 2
        If Names(0) < Names(1) Then
            NewName = "(" & Names(0)
            NewName = NewName & ":" & d
            NewName = NewName & ", " & Names(1)
            NewName = NewName & ":" & d
            NewName = NewName & ")"
        Else
            NewName = "(" & Names(1)
            NewName = NewName & ":" & d
            NewName = NewName & ", " & Names(0)
            NewName = NewName & ":" & d
            NewName = NewName & ")"
        End If

        ' Returns the bare tree string, with no Nexus header and no closing semicolon.
        NJTreeNexusString = NewName

    End Function

    ''' <summary>
    ''' Asks the user for a file name and writes a Nexus TREES block: a TRANSLATE table followed by
    ''' the tree from NewickString.
    ''' </summary>
    Sub MakeTreeViewFileOfTree(ByRef Tree As CGeneTree)
        Dim i2, k, z As Integer
        Dim s As String
        Dim Names(Tree.NTips - 1) As String
        Dim NewName As String
        ' Indexed by genetic ID, so every ID must lie in 0 to NNodes - 1.
        Dim nCopies(Tree.NNodes - 1) As Integer
        For k = 0 To Tree.NTips - 1
            z = Tree.GeneticIDs(k) 'ID of this tip
            nCopies(z) = nCopies(z) + 1
            Names(k) = Tree.GeneticIDs(k)
            ' A repeated ID gets one underscore per earlier occurrence, which keeps labels
            ' distinct. For example, the third tip with ID 4 becomes "4__".
            For i2 = 1 To nCopies(z) - 1
                Names(k) = Names(k) & "_"
            Next i2
        Next k

        NewName = Tree.NewickString()
        s = FileProcedures.Files_GetFileNameToSaveAs("Tree Files | .tre", "Name of File to Create")
        Dim sFile As String
        sFile = "#NEXUS" & vbNewLine
        sFile = sFile & vbNewLine & vbNewLine
        sFile = sFile & "BEGIN TREES;" & vbNewLine
        sFile = sFile & "[!]" & vbNewLine
        sFile = sFile & vbTab & "TRANSLATE" & vbNewLine
        ' Every entry but the last ends with a comma. The loop leaves k = NTips - 1 for the final
        ' line, so NTips must be at least 1.
        For k = 0 To Tree.NTips - 2
            sFile = sFile & vbTab & vbTab & k & vbTab & Names(k) & "," & vbNewLine
        Next
        sFile = sFile & vbTab & vbTab & k & vbTab & Names(k) & vbNewLine
        sFile = sFile & vbTab & vbTab & ";" & vbNewLine
        sFile = sFile & "TREE * no_id = " & NewName & ";" & vbNewLine
        sFile = sFile & "ENDBLOCK;"
        FileProcedures.Files_WriteToFile(s, sFile)
    End Sub

End Module
