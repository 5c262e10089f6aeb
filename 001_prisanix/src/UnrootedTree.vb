''' <summary>
''' Holds a symmetric matrix of observed distances between samples and builds an unrooted tree from
''' it by neighbor joining or UPGMA. Data come in through UseDataFromArrays,
''' ReadDistanceMatrixFromFile or the built-in example, and one of the MakeTree methods must run
''' after that. Either MakeTree method fills BranchLengths, the path-membership array X and the tree
''' string strNexus, then sets blnTreeMade. FittedDistances uses X to add up branch lengths along
''' each sample-to-sample path, and RSquared and ObsVsFittedDistances_ToString compare those sums
''' with the observed distances. MakeTreeViewFile writes strNexus into a NEXUS trees block whose
''' TRANSLATE table maps the sample indices used in the string back to sample IDs.
''' </summary>
Public Class UnrootedTree
    Private mTitle As String
    Private mNSamples As Integer
    Private mSampleIDs() As String
    ''' <summary>
    ''' Observed distances, indexed by sample position; every loader fills both halves so the matrix
    ''' is symmetric, and the diagonal stays 0 from ReDim, which MakeTreeNJ checks.
    ''' </summary>
    Private mDObs(,) As Double
    ''' <summary>
    ''' Set only at the end of a MakeTree method; ObsVsFittedDistances_ToString and MakeTreeViewFile
    ''' raise error 9999 while it is False.
    ''' </summary>
    Public blnTreeMade As Boolean
    ''' <summary>
    ''' X(i, j, m) is 1 when branch m lies on the path between samples i and j and 0 otherwise; both
    ''' (i, j) and (j, i) are always set together.
    ''' </summary>
    Private X(,,) As Integer
    ''' <summary>
    ''' Branch count of an unrooted binary tree, 2n - 3; for 5 samples that is 7, indices 0 to 6.
    ''' </summary>
    Private mNBranches As Integer
    Private BranchLengths() As Double
    ''' <summary>
    ''' Parenthesized tree string; each join wraps two child strings with their branch lengths, so
    ''' after the final step it holds the whole tree with sample indices as labels.
    ''' </summary>
    Private strNexus As String
    Public ReadOnly Property Title() As String
        Get
            Title = mTitle
        End Get
    End Property
    Public ReadOnly Property NComparisons() As Integer
        Get
            ' Number of unordered pairs; n(n - 1) is always even so the division is exact, e.g. 5
            ' samples give 10.
            NComparisons = mNSamples * (mNSamples - 1) / 2
        End Get
    End Property
    ''' <summary>
    ''' Copies IDs and the full square of D element by element, so later changes to the caller's
    ''' arrays do not reach this object; D must be at least n by n, where n is IDs.Length. The title
    ''' is left as it was.
    ''' </summary>
    Public Sub UseDataFromArrays(ByRef IDs() As String, ByRef D(,) As Double)
        Dim i As Integer
        Dim j As Integer
        mNSamples = IDs.Length
        ReDim mDObs(0 To mNSamples - 1, 0 To mNSamples - 1)
        ReDim mSampleIDs(0 To mNSamples - 1)
        For i = 0 To mNSamples - 1
            mSampleIDs(i) = IDs(i)
        Next i
        For i = 0 To mNSamples - 1
            For j = 0 To mNSamples - 1
                mDObs(i, j) = D(i, j)
            Next j
        Next i
    End Sub
    Public Sub ReadExampleDataSwofford()
        ' Five-sample example; ReDim leaves the diagonal at 0 and each off-diagonal value is
        ' written to both halves to keep the matrix symmetric.
        ReDim mSampleIDs(0 To 4)
        ReDim mDObs(0 To 4, 0 To 4)
        mNSamples = 5
        mSampleIDs(0) = "Bsu" 'Bacillus subtilis
        mSampleIDs(1) = "Bst" 'B. stearothermophilus
        mSampleIDs(2) = "Lvi" 'Lactobacillus viridescens
        mSampleIDs(3) = "Amo" 'Acetobacter methanolicus
        mSampleIDs(4) = "Mlu" 'Micrococcus luteus
        mDObs(0, 1) = 0.1715 : mDObs(1, 0) = 0.1715
        mDObs(0, 2) = 0.2147 : mDObs(2, 0) = 0.2147
        mDObs(0, 3) = 0.3091 : mDObs(3, 0) = 0.3091
        mDObs(0, 4) = 0.2326 : mDObs(4, 0) = 0.2326
        mDObs(1, 2) = 0.2991 : mDObs(2, 1) = 0.2991
        mDObs(1, 3) = 0.3399 : mDObs(3, 1) = 0.3399
        mDObs(1, 4) = 0.2058 : mDObs(4, 1) = 0.2058
        mDObs(2, 3) = 0.2795 : mDObs(3, 2) = 0.2795
        mDObs(2, 4) = 0.3943 : mDObs(4, 2) = 0.3943
        mDObs(3, 4) = 0.4289 : mDObs(4, 3) = 0.4289
    End Sub
    ''' <summary>
    ''' Returns path lengths on the built tree: for each pair it sums every branch m with X(i, j, m)
    ''' = 1, so it needs X and BranchLengths from a MakeTree method. Only i &lt; j is visited and
    ''' then mirrored; the diagonal stays 0.
    ''' </summary>
    Public Function FittedDistances() As Double(,)
        Dim tempFittedD(0 To mNSamples - 1, 0 To mNSamples - 1) As Double
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        For i = 0 To mNSamples - 1
            For j = i + 1 To mNSamples - 1
                For m = 0 To mNBranches - 1
                    If X(i, j, m) = 1 Then
                        tempFittedD(i, j) = tempFittedD(i, j) + BranchLengths(m)
                        tempFittedD(j, i) = tempFittedD(i, j)
                    End If
                Next m
            Next j
        Next i
        FittedDistances = tempFittedD
    End Function
    Public Function ObsVsFittedDistances_ToString() As String
        ' prints the fitted distances of a tree next to the observed ones.
        Dim tempString As New System.Text.StringBuilder
        Dim i As Integer
        Dim j As Integer
        Dim FittedD(,) As Double
        Dim maxLength As Integer
        Dim rSquared As Double
        ' Raises error 9999 before any tree exists, since X and BranchLengths are filled only by a
        ' MakeTree method.
        If Not blnTreeMade Then
            Err.Raise(9999)
        End If
        FittedD = FittedDistances()
        rSquared = Me.RSquared()
        maxLength = 0
        ' The longest sample ID sets the column width so the tab-separated pair columns stay
        ' aligned.
        For i = 0 To mNSamples - 1
            If mSampleIDs(i).Length > maxLength Then maxLength = mSampleIDs(i).Length
        Next i
        tempString.Append("Neighbor-Joining Tree" & ControlChars.NewLine)
        tempString.AppendLine()
        tempString.AppendLine()
        tempString.Append(Space(maxLength) & vbTab & Space(maxLength) & vbTab & "Obs D" & vbTab & "Fitted D" & ControlChars.NewLine)
        tempString.AppendLine()
        ' One line per unordered pair with i < j in row-major order, e.g. 10 lines for 5 samples.
        For i = 0 To mNSamples - 1
            For j = i + 1 To mNSamples - 1
                tempString.Append(mSampleIDs(i).PadRight(maxLength) + vbTab)
                tempString.Append(mSampleIDs(j).PadRight(maxLength) + vbTab)
                tempString.Append(Format(mDObs(i, j), "0.0000") & vbTab & Format(FittedD(i, j), "0.0000"))
                If i <> mNSamples & j <> mNSamples Then tempString.AppendLine()
            Next j
        Next i
        tempString.AppendLine()
        tempString.AppendLine()
        tempString.Append("R Squared = " & Format(rSquared, "0.000"))
        Return tempString.ToString
    End Function
    ''' <summary>
    ''' Runs n - 2 joining passes, each merging two clusters into a new node with two branches, then
    ''' one final branch joins the last two clusters. Throughout, D, Store and ID share one index
    ''' order: the merged cluster always goes to the last index and the others keep their relative
    ''' order.
    ''' </summary>
    Public Sub MakeTreeNJ()
        '  Makes unrooted tree using the Neighbor-joining method.
        Dim D(,) As Double 'Distance Matrix
        Dim Newd(,) As Double ' revised distance matrix
        Dim Sums() As Object
        Dim Q(,) As Double
        Dim min As Double
        Dim Imin As Integer
        Dim Jmin As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim x1 As Integer
        Dim x2 As Integer
        Dim branch As Integer
        Dim u As Double
        Dim v As Double
        Dim Isman As Integer
        Dim Jsman As Integer
        Dim Kbig As Integer
        Dim Ksman As Integer
        Dim nClusters As Integer
        Dim ID() As String
        Dim NodeList() As Integer
        Dim A1 As Integer
        Dim B1 As Integer
        Dim Pointer As Integer
        Dim Store()() As Integer
        Dim temp() As Integer
        'These initially are used as storage place for the the d matrix, then are used
        '  to store the revised d matrix.
        ReDim D(0 To mNSamples - 1, 0 To mNSamples - 1)
        ReDim NodeList(0 To mNSamples - 1)
        ' Store(c) lists the original sample indices in cluster c; it starts with one sample per
        ' cluster.
        ReDim Store(0 To mNSamples - 1)
        ' Initially, there are no branch lengths, so...
        mNBranches = mNSamples * 2 - 3
        ReDim BranchLengths(0 To mNBranches - 1)
        ' Initially, cladistic branches are not known.
        ReDim Me.X(0 To mNSamples - 1, 0 To mNSamples - 1, 0 To mNBranches - 1)
        ' Set initial values of store().
        For i = 0 To mNSamples - 1
            NodeList(i) = 1
            Store(i) = {i}
        Next i
        'Input the values of the two matrices.
        For i = 0 To mNSamples - 1
            For j = i + 1 To mNSamples - 1
                D(i, j) = mDObs(i, j)
                D(j, i) = mDObs(i, j)
            Next j
        Next i
        ReDim ID(0 To mNSamples - 1)
        For i = 0 To mNSamples - 1
            ' Each cluster's label starts as its sample index; these are the numbers that the
            ' TRANSLATE table in MakeTreeViewFile maps back to IDs.
            ID(i) = i
        Next i
        nClusters = mNSamples
        ' Pointer is the next free slot in BranchLengths and the third index of X; each pass takes
        ' two slots.
        Pointer = 0
        ' Loops n - 2 times, leaving two clusters; for 5 samples, passes 0, 1 and 2 reduce 5
        ' clusters to 2.
        For k = 0 To mNSamples - 3
            'set up the sums for  each taxon operational unit
            ReDim Sums(0 To nClusters - 1)
            For i = 0 To nClusters - 1
                ' A nonzero diagonal raises error 9999; the diagonal is 0 from ReDim and from the
                ' new-node row built below.
                If D(i, i) <> 0 Then
                    Err.Raise(9999)
                End If
                For j = 0 To nClusters - 1
                    ' Row totals; for the example data on the first pass they are 0.9279, 1.0163,
                    ' 1.1876, 1.3574 and 1.2616.
                    Sums(i) = Sums(i) + D(i, j)
                Next j
            Next i
            ReDim Q(0 To nClusters - 1, 0 To nClusters - 1)
            ' 9999 is a sentinel; the strict less-than below keeps the first pair in row-major
            ' order on ties.
            min = 9999
            For i = 0 To nClusters - 1
                For j = i + 1 To nClusters - 1
                    ' Divides by nClusters - 2, so at least three clusters must remain. On the last
                    ' pass of the k loop nClusters is 3.
                    Q(i, j) = D(i, j) - (Sums(i) + Sums(j)) / (nClusters - 2)
                    ' With the example data the smallest value on the first pass is Q(2, 3) =
                    ' 0.2795 - (1.1876 + 1.3574)/3 = -0.5688, so Lvi and Amo are joined first.
                    If Q(i, j) < min Then ' Finds minimum value in Q.
                        Imin = i
                        Jmin = j
                        min = Q(i, j)
                    End If
                Next j
            Next i
            ' Raised only if every Q is 9999 or more, which would leave Imin and Jmin unset.
            If min = 9999 Then Err.Raise(9999, , "Can't find minimum rate selected distance.")
            ' Length from Imin to the new node; u + v always equals D(Imin, Jmin). For example, D
            ' = 0.2, Sums 1.0 and 0.8, nClusters 5: u = 0.1 + 0.2/6 = 0.1333, v = 0.0667.
            u = D(Imin, Jmin) / 2 + (Sums(Imin) - Sums(Jmin)) / (2 * (nClusters - 2))
            v = D(Imin, Jmin) - u
            ' Branch A1 runs from the new node to cluster Imin and B1 to cluster Jmin.
            A1 = Pointer
            Pointer = Pointer + 1
            B1 = Pointer
            Pointer = Pointer + 1
            BranchLengths(A1) = u
            BranchLengths(B1) = v
            ' The child whose label compares lower as a string is written first, each with the
            ' length of its own branch, so sibling order in the output does not depend on which of
            ' Imin and Jmin is smaller.
            If ID(Imin) < ID(Jmin) Then
                strNexus = "(" & ID(Imin)
                strNexus = strNexus & ":" & u & ", " & ID(Jmin)
                strNexus = strNexus & ":" & v & ")"
            Else
                strNexus = "(" & ID(Jmin) & ":"
                strNexus = strNexus & v & ", "
                strNexus = strNexus & ID(Imin) & ":" & u & ")"
            End If
            ' The larger index is removed first so the smaller one still names the same entry if
            ' removal shifts later items down; the new node's string then goes in the last slot,
            ' where Store and D also put the merged cluster.
            If Imin > Jmin Then
                RemoveStringFromArray(ID, Imin)
                RemoveStringFromArray(ID, Jmin)
            Else
                RemoveStringFromArray(ID, Jmin)
                RemoveStringFromArray(ID, Imin)
            End If
            ReDim Preserve ID(0 To nClusters - 2)
            ID(nClusters - 2) = strNexus
            ' revise the sample identification to nodes after the taxonomic identification
            ' of the otu's.
            For branch = 0 To nClusters - 1
                If branch <> Imin Then
                    For i = 0 To UBound(Store(branch))
                        For j = 0 To UBound(Store(Imin))
                            Isman = Store(branch)(i)
                            Jsman = Store(Imin)(j)
                            X(Isman, Jsman, A1) = 1
                            X(Jsman, Isman, A1) = 1
                        Next j
                    Next i
                End If
                If branch <> Jmin Then
                    For i = 0 To UBound(Store(branch))
                        For j = 0 To UBound(Store(Jmin))
                            Isman = Store(branch)(i)
                            Jsman = Store(Jmin)(j)
                            X(Isman, Jsman, B1) = 1
                            X(Jsman, Isman, B1) = 1
                        Next j
                    Next i
                End If
            Next branch
            '  now begin to revise the d matrix
            x1 = Store(Imin).Length
            x2 = Store(Jmin).Length
            ReDim temp(0 To x1 + x2 - 1)
            For i = 0 To x1 - 1
                temp(i) = Store(Imin)(i)
            Next i
            For j = 0 To x2 - 1
                temp(j + x1) = Store(Jmin)(j)
            Next j
            'Shift the values of Store down and then replace Imin and Jmin with combined group.
            If Imin > Jmin Then
                For i = Imin To nClusters - 2
                    Store(i) = Store(i + 1)
                Next i
                For j = Jmin To nClusters - 3
                    Store(j) = Store(j + 1)
                Next j
                Store(nClusters - 2) = temp
                ReDim Preserve Store(0 To nClusters - 2)
            Else
                For j = Jmin To nClusters - 2
                    Store(j) = Store(j + 1)
                Next j
                For i = Imin To nClusters - 3
                    Store(i) = Store(i + 1)
                Next i
                Store(nClusters - 2) = temp
                ReDim Preserve Store(0 To nClusters - 2)
            End If
            ' One extra row and column, at index nClusters, for the new node.
            ReDim Newd(0 To nClusters, 0 To nClusters)
            'Store the values of d into newd
            For i = 0 To nClusters - 1
                For j = 0 To nClusters - 1
                    Newd(i, j) = D(i, j)
                Next j
            Next i
            ' With the example data on the first pass, Bsu's distance to the new node is (0.2147 +
            ' 0.3091 - 0.2795)/2 = 0.12215.
            For m = 0 To nClusters - 1
                ' Distance from each cluster to the new node. Newd(nClusters, nClusters) stays 0, which
                ' keeps the diagonal zero for the check above.
                Newd(m, nClusters) = (Newd(Imin, m) + Newd(Jmin, m) - Newd(Imin, Jmin)) / 2
                Newd(nClusters, m) = Newd(m, nClusters)
            Next m
            ' look up values of cladistic branches to remove the value of Imin and Jmin.
            ReDim D(0 To nClusters - 2, 0 To nClusters - 2)
            Isman = 0
            Jsman = 0
            For i = 0 To nClusters
                If i <> Imin And i <> Jmin Then
                    Isman = Isman + 1
                    Jsman = 0
                    For j = 0 To nClusters
                        If j <> Imin And j <> Jmin Then
                            Jsman = Jsman + 1
                            D(Isman - 1, Jsman - 1) = Newd(i, j)
                        End If
                    Next j
                End If
            Next i
            nClusters = nClusters - 1
        Next k
        'finish the tree construction
        v = D(0, 1)
        BranchLengths(Pointer) = v
        ' The last branch joins the two remaining clusters: each side of the string gets half of it.
        v = v / 2
        If ID(0) < ID(1) Then
            strNexus = "(" & ID(0)
            strNexus = strNexus & ":" & v
            strNexus = strNexus & ", " & ID(1)
            strNexus = strNexus & ":" & v
            strNexus = strNexus & ")"
        Else
            strNexus = "(" & ID(1)
            strNexus = strNexus & ":" & v
            strNexus = strNexus & ", " & ID(0)
            strNexus = strNexus & ":" & v
            strNexus = strNexus & ")"
        End If
        ' Every pair split between the final two clusters crosses this last branch.
        For i = 0 To UBound(Store(0))
            For j = 0 To UBound(Store(1))
                Ksman = Store(0)(i)
                Kbig = Store(1)(j)
                X(Ksman, Kbig, Pointer) = 1
                X(Kbig, Ksman, Pointer) = 1
            Next j
        Next i
        blnTreeMade = True
    End Sub
    ''' <summary>
    ''' Same loop shape, index bookkeeping and X marking as MakeTreeNJ, but it joins the pair with
    ''' the smallest current distance and sets the new node's height to half that distance. H(c) is
    ''' the height of cluster c, 0 for single samples, and each branch length is the parent height
    ''' minus the child height.
    ''' </summary>
    Public Sub MakeTreeUPGMA()
        '  Makes tree using the UPGMA method.
        Dim D(,) As Double 'Distance Matrix
        Dim Newd(,) As Double ' revised distance matrix
        Dim Imin As Integer
        Dim Jmin As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim n1 As Integer
        Dim n2 As Integer
        Dim branch As Integer
        Dim u As Double
        Dim v As Double
        Dim Kbig As Integer
        Dim Ksman As Integer
        Dim nClusters As Integer
        Dim ID() As String
        Dim NodeList() As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim Pointer As Integer
        Dim Store()() As Integer
        Dim H() As Double
        Dim QMin As Double
        Dim Height As Double
        Dim uprime As Double
        Dim vprime As Double
        'These initially are used as storage place for the the d matrix, then are used
        '  to store the revised d matrix.
        ReDim D(0 To mNSamples - 1, 0 To mNSamples - 1)
        ReDim Store(0 To mNSamples - 1)
        ' Initially, there are no branch lengths, so...
        mNBranches = mNSamples * 2 - 3
        ReDim BranchLengths(0 To mNBranches - 1)
        ' Initially, cladistic branches are not known.
        ReDim Me.X(0 To mNSamples - 1, 0 To mNSamples - 1, 0 To mNBranches - 1)
        ' Set initial values of store().
        For i = 0 To mNSamples - 1
            Store(i) = {i}
        Next i
        'Input the values of the two matrices.
        For i = 0 To mNSamples - 1
            For j = i + 1 To mNSamples - 1
                D(i, j) = mDObs(i, j)
                D(j, i) = mDObs(i, j)
            Next j
        Next i
        ReDim H(0 To mNSamples - 1)
        ReDim ID(0 To mNSamples - 1)
        For i = 0 To mNSamples - 1
            ID(i) = i
        Next i
        nClusters = mNSamples
        Pointer = 0
        For k = 0 To mNSamples - 3
            ' Sentinel as in MakeTreeNJ; ties keep the first pair in row-major order. With the
            ' example data the first pick is D(0, 1) = 0.1715, joining Bsu and Bst.
            QMin = 9999
            For i = 0 To nClusters - 1
                For j = i + 1 To nClusters - 1
                    If D(i, j) < QMin Then ' Finds minimum value in Q.
                        Imin = i
                        Jmin = j
                        QMin = D(i, j)
                    End If
                Next j
            Next i
            'This section draws the branches into the tree and finds the branch
            'lengths.
            'calculate the new length
            Height = 0.5 * QMin
            uprime = Height - H(Imin)
            vprime = Height - H(Jmin)
            'write branch lengths to branchlengths()
            u = uprime
            v = vprime
            t1 = Pointer
            Pointer = Pointer + 1
            t2 = Pointer
            Pointer = Pointer + 1
            BranchLengths(t1) = u
            BranchLengths(t2) = v
            If ID(Imin) < ID(Jmin) Then
                strNexus = "(" & ID(Imin)
                strNexus = strNexus & ":" & u
                strNexus = strNexus & ", " & ID(Jmin)
                strNexus = strNexus & ":" & v
                strNexus = strNexus & ")"
            Else
                strNexus = "(" & ID(Jmin) & ":"
                strNexus = strNexus & v & ", "
                strNexus = strNexus & ID(Imin) & ":" & u & ")"
            End If
            If Imin > Jmin Then
                RemoveStringFromArray(ID, Imin)
                RemoveStringFromArray(ID, Jmin)
            Else
                RemoveStringFromArray(ID, Jmin)
                RemoveStringFromArray(ID, Imin)
            End If
            ReDim Preserve ID(0 To nClusters - 2)
            ID(nClusters - 2) = strNexus
            ' revise the sample identification to nodes after the taxonomic identification
            ' of the otu's.
            For branch = 0 To nClusters - 1
                If branch <> Imin Then
                    For i = 0 To UBound(Store(branch))
                        For j = 0 To UBound(Store(Imin))
                            Ksman = Store(branch)(i)
                            Kbig = Store(Imin)(j)
                            X(Ksman, Kbig, t1) = 1
                            X(Kbig, Ksman, t1) = 1
                        Next j
                    Next i
                End If
                If branch <> Jmin Then
                    For i = 0 To UBound(Store(branch))
                        For j = 0 To UBound(Store(Jmin))
                            Ksman = Store(branch)(i)
                            Kbig = Store(Jmin)(j)
                            X(Ksman, Kbig, t2) = 1
                            X(Kbig, Ksman, t2) = 1
                        Next j
                    Next i
                End If
            Next branch
            '  now begin to revise the d matrix
            n1 = Store(Imin).Length
            n2 = Store(Jmin).Length
            ReDim NodeList(0 To n1 + n2 - 1)
            For i = 0 To n1 - 1
                NodeList(i) = Store(Imin)(i)
            Next i
            For j = 0 To n2 - 1
                NodeList(j + n1) = Store(Jmin)(j)
            Next j
            'Record heights
            ReDim Preserve H(0 To nClusters)
            H(nClusters) = Height
            ReDim Newd(0 To nClusters, 0 To nClusters)
            'Store the values of d into newd
            For i = 0 To nClusters - 1
                For j = 0 To nClusters - 1
                    Newd(i, j) = D(i, j)
                Next j
            Next i
            Dim newDistance As Double
            For m = 0 To nClusters - 1
                If m <> Imin AndAlso m <> Jmin Then
                    ' Size-weighted mean of the two children's distances: with n1 = 1, n2 = 2 and
                    ' distances 0.3 and 0.4 it is (0.3 + 0.8)/3 = 0.3667. Rows and columns Imin
                    ' and Jmin are skipped because they are dropped below.
                    newDistance = ((Newd(Imin, m)) * n1 + (Newd(Jmin, m)) * n2) / (n1 + n2)
                    Newd(m, nClusters) = newDistance
                    Newd(nClusters, m) = newDistance
                End If
            Next m
            ' look up values of cladistic branches to remove the value of Imin and Jmin.
            If Imin > Jmin Then
                RemoveDoubleFromArray(H, Imin)
                RemoveDoubleFromArray(H, Jmin)
            Else
                RemoveDoubleFromArray(H, Jmin)
                RemoveDoubleFromArray(H, Imin)
            End If
            If Imin > Jmin Then
                For i = Imin To nClusters - 2
                    Store(i) = Store(i + 1)
                Next i
                For j = Jmin To nClusters - 3
                    Store(j) = Store(j + 1)
                Next j
                Store(nClusters - 2) = NodeList
                ReDim Preserve Store(0 To nClusters - 2)
            Else
                For j = Jmin To nClusters - 2
                    Store(j) = Store(j + 1)
                Next j
                For i = Imin To nClusters - 3
                    Store(i) = Store(i + 1)
                Next i
                Store(nClusters - 2) = NodeList
                ReDim Preserve Store(0 To nClusters - 2)
            End If
            ' Same compaction as in MakeTreeNJ: rows and columns Imin and Jmin are left out and
            ' the new node lands at index nClusters - 2.
            ReDim D(0 To nClusters - 2, 0 To nClusters - 2)
            Dim counter As Integer
            Dim interior As Integer
            counter = 0
            interior = 0
            For i = 0 To nClusters
                If i <> Imin And i <> Jmin Then
                    counter = counter + 1
                    interior = 0
                    For j = 0 To nClusters
                        If j <> Imin And j <> Jmin Then
                            interior = interior + 1
                            D(counter - 1, interior - 1) = Newd(i, j)
                        End If
                    Next j
                End If
            Next i
            nClusters = nClusters - 1
        Next k
        'finish the tree construction
        Height = D(0, 1) / 2
        uprime = Height - H(0)
        vprime = Height - H(1)
        BranchLengths(Pointer) = uprime + vprime
        If ID(0) < ID(1) Then
            strNexus = "(" & ID(0)
            strNexus = strNexus & ":" & uprime
            strNexus = strNexus & ", " & ID(1)
            strNexus = strNexus & ":" & vprime
            strNexus = strNexus & ")"
        Else
            strNexus = "(" & ID(1)
            strNexus = strNexus & ":" & vprime
            strNexus = strNexus & ", " & ID(0)
            strNexus = strNexus & ":" & uprime
            strNexus = strNexus & ")"
        End If
        For i = 0 To UBound(Store(0))
            For j = 0 To UBound(Store(1))
                Ksman = Store(0)(i)
                Kbig = Store(1)(j)
                X(Ksman, Kbig, Pointer) = 1
                X(Kbig, Ksman, Pointer) = 1
            Next j
        Next i
        blnTreeMade = True
    End Sub
    ''' <summary>
    ''' Builds a NEXUS trees block around strNexus and writes it with Files_WriteToFile; an empty
    ''' name is first replaced by one from Files_GetFileNameToSaveAs.
    ''' </summary>
    Public Sub MakeTreeViewFile(Optional ByVal strFileName As String = "")
        ' 3PGSpop uses TreeView to output trees, so...
        Dim i As Integer
        Dim tempStr As String
        If Not blnTreeMade Then
            Err.Raise(9999)
        End If
        If strFileName = "" Then
            strFileName = Files_GetFileNameToSaveAs("Tree view file | *.tre", "Name of File to Create")
        End If
        tempStr = "#NEXUS" & ControlChars.NewLine
        tempStr = tempStr & ControlChars.NewLine & ControlChars.NewLine
        tempStr = tempStr & "BEGIN TREES;" & ControlChars.NewLine
        tempStr = tempStr & "[!]" & ControlChars.NewLine
        tempStr = tempStr & vbTab & "TRANSLATE" & ControlChars.NewLine
        ' TRANSLATE pairs each sample index, the label used inside strNexus, with its ID; every
        ' entry but the last ends in a comma.
        For i = 0 To mNSamples - 1
            tempStr = tempStr & vbTab & i & vbTab & mSampleIDs(i)
            If i < mNSamples - 1 Then tempStr = tempStr & ","
            tempStr = tempStr & ControlChars.NewLine
        Next i
        tempStr = tempStr & vbTab & ";" & ControlChars.NewLine
        tempStr = tempStr & "UTREE * Unknown_distance = " & strNexus & ";" & ControlChars.NewLine
        tempStr = tempStr & "ENDBLOCK;"
        Files_WriteToFile(strFileName, tempStr)
    End Sub
    ''' <summary>
    ''' Writes the full square matrix, diagonal included, as tab-separated rows led by IDs padded to
    ''' the longest ID; the title and a blank line come first when the title is not empty, and the
    ''' last row has no line break.
    ''' </summary>
    Public Function DistanceMatrixToString() As String
        Dim i As Integer
        Dim j As Integer
        Dim longestIDLength As Integer
        Dim tempString As New System.Text.StringBuilder
        longestIDLength = 0
        For i = 0 To mNSamples - 1
            If mSampleIDs(i).Length > longestIDLength Then longestIDLength = (mSampleIDs(i).Length)
        Next i
        If mTitle <> "" Then
            tempString.Append(mTitle & vbNewLine & ControlChars.NewLine)
        End If
        For i = 0 To mNSamples - 1
            tempString.Append(mSampleIDs(i).PadRight(longestIDLength))
            For j = 0 To mNSamples - 1
                tempString.Append(ControlChars.Tab)
                tempString.Append(Format(mDObs(i, j), "0.0000"))
            Next j
            If i < mNSamples - 1 Then tempString.AppendLine()
        Next i
        DistanceMatrixToString = tempString.ToString
    End Function
    ''' <summary>
    ''' Loads title, IDs and distances through a DistanceMatrix; when its read returns False this
    ''' returns False before any field is changed.
    ''' </summary>
    Public Function ReadDistanceMatrixFromFile(Optional ByVal strPath As String = "") As Boolean
        ' Reads a distance matrix from a text file with given path.
        Dim inFile As DistanceMatrix
        Dim i As Integer
        Dim j As Integer
        inFile = New DistanceMatrix
        If Not inFile.ReadMatrixFromTextFile(strPath) Then
            'This means an error occurred reading the input file.
            Return False
        End If
        mTitle = inFile.Title
        mNSamples = inFile.NPops
        ReDim mSampleIDs(0 To mNSamples - 1)
        For i = 0 To mNSamples - 1
            mSampleIDs(i) = inFile.IDs(i)
        Next i
        ReDim mDObs(0 To mNSamples - 1, 0 To mNSamples - 1)
        ' Only entries below the diagonal (j < i) are read and mirrored, so the upper half of the
        ' file matrix is not used and the diagonal stays 0 from ReDim.
        For i = 0 To mNSamples - 1
            For j = 0 To i - 1
                mDObs(i, j) = inFile.D(i, j)
                mDObs(j, i) = mDObs(i, j)
            Next j
        Next i
        Return True
    End Function
    ''' <summary>
    ''' Coefficient of determination of fitted against observed distances over pairs with i &lt; j:
    ''' 1 minus the residual sum of squares over the total sum of squares about the mean. A perfect
    ''' fit gives 1 and a fit worse than the mean gives a negative value. When all observed
    ''' distances are equal SSTotal is 0 and the Double division yields NaN or negative infinity
    ''' instead of raising.
    ''' </summary>
    Public Function RSquared() As Double
        Dim meanD As Double
        Dim FittedD(,) As Double
        Dim i As Integer
        Dim j As Integer
        Dim SSModel As Double
        Dim SSTotal As Double
        FittedD = FittedDistances()
        ' first, calculate mean.
        For i = 0 To mNSamples - 1
            For j = i + 1 To mNSamples - 1
                meanD = meanD + mDObs(i, j)
            Next j
        Next i
        ' meanD was summed over NComparisons pairs, so this is the mean observed distance; the
        ' example data give 2.8754/10 = 0.28754.
        meanD = meanD / NComparisons
        For i = 0 To mNSamples - 1
            For j = i + 1 To mNSamples - 1
                SSModel = SSModel + (FittedD(i, j) - mDObs(i, j)) ^ 2
                SSTotal = SSTotal + (mDObs(i, j) - meanD) ^ 2
            Next j
        Next i
        RSquared = 1 - (SSModel / SSTotal)
    End Function
End Class
