''' <summary>
''' Holds one genealogy as parallel arrays over node indices: Times, Ancestors and GeneticIDs, sized
''' to NNodes = 2n-1 for n sampled genes. Tips are 0..n-1 and keep time 0, and each internal node
''' gets a higher index than both of its children. NewCoalescentTree_Migration and
''' NewCoalescentTree_Isolation build the tree, or PrepareTreeArrays can be called first on an empty
''' instance. These builders share CoalesceTwoNodes, MigrateNode and CombinePops, which keep each
''' population's live lineages in rows of one NodesToCoalesce table. Mutate* routines then fill
''' GeneticIDs from the root downward, and the other routines turn the tree into tip counts,
''' pairwise distances or Newick text.
''' </summary>
Public Class CGeneTree

    Public ID As String

    ''' <summary>
    ''' Total node count, 2n-1 for n tips; the root is always index NNodes-1 because it is the last
    ''' node created.
    ''' </summary>
    Public NNodes As Integer
    ''' <summary>
    ''' Builders store times in generations, scaled by 2*Ne; tips are never assigned, so they stay
    ''' at 0.
    ''' </summary>
    Public Times() As Double 'times for node i

    '-----------------------------------------------------------------------------------------------------
    ' Ancestors(i) and GeneticIDs(i) are the ancestor and gene for node i
    ' An ancestor of -1 means that the node has not been joined to the tree yet.
    Public Ancestors(), GeneticIDs() As Integer

    ''' <summary>
    ''' Neighbour joining on the given distance matrix. Only the upper triangle of dij is read. The
    ''' result is a nested label string with branch lengths, where labels are the original row
    ''' indices.
    ''' </summary>
    Public Function NJTreeNexusString(ByRef dij(,) As Double) As String

        Dim N, i, j, x1, x2, z As Integer
        Dim l1, l2, x, y As Double
        Dim dj(), dij2d(,) As Double, dij3d(,), d2d(,) As Double, q, mm As Double
        Dim Min_x1, Min_x2 As Integer
        Dim u, v, w As Integer
        Dim ZNodeStr As String
        Dim ZNodes() As String

        ' The starting number of taxa is taken from the first dimension only, so dij must be
        ' square.
        N = UBound(dij) + 1

        ' Working matrix, mirrored from the upper triangle; its diagonal is never written and so
        ' stays 0.
        ReDim dij2d(N - 1, N - 1)
        For i = 0 To N - 1
            For j = i + 1 To N - 1
                dij2d(i, j) = dij(i, j)
                dij2d(j, i) = dij(i, j)
            Next
        Next

        ' Subtree labels, one per matrix row. Integers stored as strings ("0", "1", ...) that grow
        ' into nested text as nodes are joined.
        ReDim ZNodes(N - 1)
        For w = 0 To N - 1
            ZNodes(w) = w
        Next

        ' Each pass joins two rows into one, so N drops by one per pass; after N-2 passes exactly
        ' two rows remain for the final join.
        For u = 0 To N - 3

            'Step1:  Calculate Dj-values
            ReDim dj(N - 1)
            ' dj(i) is the row sum r_i. The diagonal must be 0 for these sums and the joining
            ' formulas to hold.
            For i = 0 To N - 1
                If dij2d(i, i) <> 0 Then Err.Raise(9999)
                For j = 0 To N - 1
                    dj(i) = dj(i) + dij2d(i, j)
                Next
            Next

            'Step 2:  Calculate dij3d-matrix
            ReDim dij3d(N - 1, N - 1)
            ' mm begins at 9999, so a pair is only selected if its score is below that value;
            ' otherwise the raise below fires.
            mm = 9999
            For i = 0 To N - 1
                For j = i + 1 To N - 1
                    ' Score d_ij - (r_i + r_j)/(N-2) is the usual Q value divided by N-2, so the
                    ' minimising pair is the same. Example with N=4, d=5, r_i=12, r_j=10: 5 - 22/2
                    ' = -6.
                    dij3d(i, j) = dij2d(i, j) - (dj(i) + dj(j)) / (N - 2)
                    If dij3d(i, j) < mm Then
                        Min_x1 = i
                        Min_x2 = j
                        mm = dij3d(i, j)
                    End If
                Next
            Next
            If mm = 9999 Then Err.Raise(9999, , "Can't find minimum rate selected distance.")


            'okay, we've searched through the Q matrix for two nodes that should be joined and condensed
            'now let's use the weighted average to assign branch lengths for the condensed branches.
            l1 = dij2d(Min_x1, Min_x2) / 2 + (dj(Min_x1) - dj(Min_x2)) / (2 * (N - 2))
            ' l1 = d/2 + (r_i - r_j)/(2(N-2)) and l2 = d - l1. With the numbers above: l1 = 2.5 +
            ' 2/4 = 3, and l2 = 2.
            l2 = dij2d(Min_x1, Min_x2) - l1


            ' Labels are compared as strings, so "10" sorts before "2"; this only fixes which
            ' child is written first.
            If ZNodes(Min_x1) < ZNodes(Min_x2) Then
                'add newick string to d2d array
                ZNodeStr = "(" & ZNodes(Min_x1)
                ZNodeStr = ZNodeStr & ":" & l1
                ZNodeStr = ZNodeStr & ", " & ZNodes(Min_x2)
                ZNodeStr = ZNodeStr & ":" & l2
                ZNodeStr = ZNodeStr & ")"
            Else
                'add newick string to d2d array
                ZNodeStr = "(" & ZNodes(Min_x2) & ":"
                ZNodeStr = ZNodeStr & l2 & ", "
                ZNodeStr = ZNodeStr & ZNodes(Min_x1)
                ZNodeStr = ZNodeStr & ":" & l1
                ZNodeStr = ZNodeStr & ")"
            End If

            'Step 3a: add a node
            N = N + 1
            ReDim Preserve ZNodes(N - 1)
            ZNodes(N - 1) = ZNodeStr


            ' The old matrix is copied and then extended with one row and column for the new node.
            ' Its diagonal entry stays 0.
            ReDim d2d(N - 1, N - 1)
            For i = 0 To N - 2
                For j = 0 To N - 2
                    d2d(i, j) = dij2d(i, j)
                Next
            Next
            For j = 0 To N - 2
                ' Distance from the new node u to each other row k is (d(a,k) + d(b,k) -
                ' d(a,b))/2.
                d2d(j, N - 1) = (d2d(Min_x1, j) + d2d(Min_x2, j) - d2d(Min_x1, Min_x2)) / 2
                d2d(N - 1, j) = d2d(j, N - 1)
            Next

            ' The higher index is removed first, so the lower index still points at the right
            ' entry. Example with 5 labels [0,1,2,3,new] joining 1 and 3: removing 3 gives
            ' [0,1,2,new], then removing 1 gives [0,2,new].
            If Min_x1 > Min_x2 Then
                For j = Min_x1 To N - 2
                    ZNodes(j) = ZNodes(j + 1)
                Next
                For j = Min_x2 To N - 3
                    ZNodes(j) = ZNodes(j + 1)
                Next
            Else
                For j = Min_x2 To N - 2
                    ZNodes(j) = ZNodes(j + 1)
                Next
                For j = Min_x1 To N - 3
                    ZNodes(j) = ZNodes(j + 1)
                Next
            End If

            ' The array keeps its extended length, but only the first N-2 entries are read after
            ' this.
            ReDim Preserve ZNodes(N - 1)

            ' N is now the old count minus one: plus one for the new node, minus two for the
            ' joined rows.
            N = N - 2
            ' Copies d2d without rows and columns Min_x1 and Min_x2. Surviving rows keep their
            ' order and the new node ends up last, which matches the ZNodes shifts above.
            ReDim dij2d(N - 1, N - 1)

            ' x1 and x2 are one past the destination row and column, so the store uses x1-1 and
            ' x2-1.
            x1 = 0
            x2 = 0
            ' N+1 is the last index of d2d, because N was reduced by two after d2d was sized.
            For j = 0 To N + 1
                If j = Min_x1 Or j = Min_x2 Then Continue For
                x1 = x1 + 1
                x2 = 0
                For z = 0 To N + 1
                    If z = Min_x1 Or z = Min_x2 Then Continue For
                    x2 = x2 + 1
                    dij2d(x1 - 1, x2 - 1) = d2d(j, z)
                Next

            Next


        Next u


        ' The last two subtrees are split evenly, each getting half of their remaining distance.
        x = dij2d(0, 1) / 2

        If ZNodes(0) < ZNodes(1) Then
            ZNodeStr = "(" & ZNodes(0)
            ZNodeStr = ZNodeStr & ":" & x
            ZNodeStr = ZNodeStr & ", " & ZNodes(1)
            ZNodeStr = ZNodeStr & ":" & x
            ZNodeStr = ZNodeStr & ")"
        Else
            ZNodeStr = "(" & ZNodes(1)
            ZNodeStr = ZNodeStr & ":" & x
            ZNodeStr = ZNodeStr & ", " & ZNodes(0)
            ZNodeStr = ZNodeStr & ":" & x
            ZNodeStr = ZNodeStr & ")"
        End If

        ' No trailing ";" is added.
        Return ZNodeStr

    End Function

    ''' <summary>
    ''' Writes the tree as Newick text. Tips are labelled by node index, not by GeneticIDs, and
    ''' branch lengths are parent time minus child time with four decimals.
    ''' </summary>
    Public Function NewickString() As String

        Dim i, j As Integer
        Dim l1, l2 As Double
        Dim S(), S1, S2, S3, S4, NewStr As String
        Dim Node1(), Node2(), Ancestor As Integer

        ' S(i) holds the finished subtree text for node i. Children are always built before their
        ' parent because children have lower indices.
        ReDim S(NNodes - 1)
        ReDim Node1(NNodes - 1), Node2(NNodes - 1)

        ' Node1 and Node2 record each node's two children; -1 means no child recorded.
        For i = 0 To NNodes - 1
            Node1(i) = -1
            Node2(i) = -1
        Next


        ' The root is left out because it has no ancestor. Each other node is filed under its
        ' parent, in the first free child slot.
        For i = 0 To NNodes - 2
            Ancestor = Ancestors(i)
            If Node1(Ancestor) = -1 Then
                Node1(Ancestor) = i
            Else 'If Node1(Ancestor) <> -1 
                Node2(Ancestor) = i
            End If
        Next

        ' Tips are labelled by their index number.
        For i = 0 To NTips() - 1
            S(i) = i
        Next

        ' Internal nodes run in index order, so both children's strings already exist when a node
        ' is processed.
        For i = NTips() To NNodes - 1
            l1 = Times(i) - Times(Node1(i))
            l2 = Times(i) - Times(Node2(i))
            S1 = Format(l1, "0.0000")
            S2 = Format(l2, "0.0000")
            S3 = S(Node1(i))
            S4 = S(Node2(i))

            NewStr = "(" & S3 & ":" & S1 & "," & S4 & ":" & S2 & ")"
            S(i) = NewStr
        Next

        ' The last string built belongs to the root, NNodes-1, so it is the whole tree.
        Return NewStr


    End Function

    ''' <summary>
    ''' Finds the deepest shared ancestor by repeatedly moving up from whichever node has the
    ''' younger parent. The two parent times are then compared again.
    ''' </summary>
    Public Function MostRecentCommonAncestor(node1 As Integer, node2 As Integer) As Integer

        Dim MCA, p1, p2 As Integer
        Dim t1, t2 As Double

        p1 = Ancestors(node1)
        p2 = Ancestors(node2)
        t1 = Times(p1)
        t2 = Times(p2)

        ' Distinct parents with equal times cannot be ordered, so this raises.
        If p1 <> p2 And t1 = t2 Then Err.Raise(9999)
        ' Two nodes with the same parent meet there, and this includes the case node1 = node2.
        If p1 = p2 Then Return p1
        ' The argument order is swapped on each step up, but the result does not depend on it.
        ' Example: if parents 7 and 9 have times 3 and 5, the walk moves from 7 to its parent and
        ' compares that with 9.
        If t1 < t2 Then Return MostRecentCommonAncestor(p1, node2)
        If t2 < t1 Then Return MostRecentCommonAncestor(p2, node1)


    End Function

    ''' <summary>
    ''' Pairwise tip distances for a tree whose tips all sit at time 0.
    ''' </summary>
    Public Function DistanceMatrixTree() As Double(,)


        Dim N As Integer
        Dim dij(,) As Double
        Dim i1, i2 As Integer


        N = NTips()
        ReDim dij(N - 1, N - 1)

        For i1 = 0 To N - 1
            For i2 = i1 + 1 To N - 1
                ' Two tips at time 0 are each Times(mrca) from their common ancestor, so the path
                ' between them is twice that. Example: an MRCA at 40 gives 80.
                dij(i1, i2) = 2 * Times(MostRecentCommonAncestor(i1, i2))
                dij(i2, i1) = dij(i1, i2)
            Next
        Next

        Return dij

    End Function

    ''' <summary>
    ''' Tips in a binary tree with NNodes nodes. The division is floating-point and the result is
    ''' converted on return; for 2n-1 nodes it is exactly n.
    ''' </summary>
    Public Function NTips() As Integer

        Return ((NNodes + 1) / 2)

    End Function

    ''' <summary>
    ''' Counts the distinct GeneticIDs among tips. When CountGene is passed, only tips flagged True
    ''' are counted.
    ''' </summary>
    Public Function NAllelesAtTreeTips(Optional ByVal CountGene() As Boolean = Nothing) As Integer

        ' Flags are indexed directly by ID, so tip IDs must fall within 0..999.
        Dim Genes(999) As Boolean, x As Integer
        Dim pop, Gene, NTips, NGenes As Integer

        ' With NNodes = 0 the value 0.5 rounds to 0 under banker's rounding, so an empty tree
        ' raises here.
        NTips = ((NNodes + 1) / 2)
        If NTips = 0 Then Err.Raise(9999)

        ' NGenes tracks the largest ID seen, so the counting loop below only scans up to it.
        If CountGene Is Nothing Then
            For pop = 0 To NTips - 1
                Gene = GeneticIDs(pop)
                If Gene > NGenes Then NGenes = Gene
                Genes(Gene) = True
            Next
        End If

        ' Unflagged tips are skipped, so their alleles do not count.
        If CountGene IsNot Nothing Then
            For pop = 0 To NTips - 1
                If CountGene(pop) = False Then Continue For
                Gene = GeneticIDs(pop)
                If Gene > NGenes Then NGenes = Gene
                Genes(Gene) = True
            Next
        End If

        ' Example: tip IDs 2, 0, 2 set flags 0 and 2, which gives 2.
        For x = 0 To NGenes
            If Genes(x) = True Then
                NAllelesAtTreeTips = NAllelesAtTreeTips + 1
            End If
        Next


    End Function


    ''' <summary>
    ''' Shuffles GeneticIDs within each sample's contiguous block of tip indices. IDs never move
    ''' between samples.
    ''' </summary>
    Public Sub RandomizeGeneticIDs(ByRef SampleSizes() As Integer)
        'randomizes the genetic ids in each sample.

        Dim n1, n, imin, imax, i, j As Integer

        ' Blocks follow the order of SampleSizes. Example with sizes {3,2}: indices 0..2, then
        ' 3..4.
        n = SampleSizes.Length
        imin = 0
        imax = SampleSizes(0) - 1
        ' imin and imax slide forward by one block per pass. The first block's bounds are set
        ' before the loop.
        For i = 0 To n - 1
            If i > 0 Then
                imin = imin + SampleSizes(i - 1)
                imax = imax + SampleSizes(i)
            End If
            ' Each position swaps with a random position in the same block.
            For n1 = imin To imax
                j = RandomNumbers.RandomInteger(imin, imax)
                Sorting.SwapIntegers(GeneticIDs(n1), GeneticIDs(j))
            Next
        Next


    End Sub

    ''' <summary>
    ''' Only sizes the arrays. NNodes is not set, and Ancestors is not filled with -1.
    ''' </summary>
    Public Sub Dimension(ByVal NTotalNodes As Integer)

        ReDim Times(NTotalNodes - 1)
        ReDim Ancestors(NTotalNodes - 1)
        ReDim GeneticIDs(NTotalNodes - 1)

    End Sub

    ''' <summary>
    ''' Sizes and resets the arrays for a new tree with as many tips as the first mmNSamples sample
    ''' sizes add up to.
    ''' </summary>
    Public Sub PrepareTreeArrays(ByVal mmNSamples As Integer, ByVal mmNSampleSizes() As Integer)

        ' Must be called on a tree that has not been sized yet, because NNodes is still 0 then.
        If NNodes > 0 Then Err.Raise(9999)

        Dim i, NTips, NTotalNodes As Integer

        For i = 0 To mmNSamples - 1
            NTips = NTips + mmNSampleSizes(i)
        Next
        ' A binary tree with n tips has n-1 internal nodes. Example: 5 tips give 9 nodes.
        NTotalNodes = 2 * NTips - 1
        NNodes = NTotalNodes

        ReDim Times(NTotalNodes - 1)
        ReDim Ancestors(NTotalNodes - 1)
        ReDim GeneticIDs(NTotalNodes - 1)

        ' -1 marks a node not yet joined and an ID not yet assigned; CoalesceTwoNodes checks for
        ' this marker before joining.
        For i = 0 To NTotalNodes - 1
            Ancestors(i) = -1
            GeneticIDs(i) = -1
        Next

    End Sub

    ''' <summary>
    ''' Stepwise mutation: the root gets ID 1000, and each branch adds a Poisson number of +1/-1
    ''' steps to its parent's ID.
    ''' </summary>
    Public Sub MutateSSM(ByVal u As Double)

        Dim Node, Anc, i As Integer
        Dim t, t2 As Double, PoisLambda, NewAllele As Integer

        'ignore Node=NNodes-1

        GeneticIDs(NNodes - 1) = 1000
        ' Nodes run downward from the root, and parents have higher indices, so a parent's ID is
        ' always set before its children.
        For Node = NNodes - 2 To 0 Step -1
            Anc = Ancestors(Node)
            t = Times(Anc)
            t2 = t - Times(Node)
            ' The number of mutations on a branch is drawn from a Poisson distribution with mean u
            ' times the branch length.
            PoisLambda = RandomNumbers.RandomNumberPoisson(t2 * u)
            NewAllele = 0
            ' Each step is +1 or -1 with equal chance. Example: +,+,- on a branch under 1000 gives
            ' 1001.
            For i = 1 To PoisLambda
                If RandomNumbers.RandomDouble() > 0.5 Then
                    NewAllele = NewAllele + 1
                Else
                    NewAllele = NewAllele - 1
                End If
            Next
            NewAllele = GeneticIDs(Anc) + NewAllele
            GeneticIDs(Node) = NewAllele
        Next


    End Sub

    ''' <summary>
    ''' Infinite alleles: a branch with at least one mutation gets an allele number never used
    ''' before; otherwise it copies its parent.
    ''' </summary>
    Public Sub MutateIAM(ByVal u As Double)

        Dim Node, Anc As Integer
        Dim T, t2 As Double, LastAllele, NewAllele As Integer

        'ignore Node=Nnodes-1
        GeneticIDs(NNodes - 1) = 0
        ' New alleles start at 2 and count upward, so they never repeat the root's 0.
        LastAllele = 1
        For Node = NNodes - 2 To 0 Step -1
            Anc = Ancestors(Node)
            T = Times(Anc)
            t2 = T - Times(Node)
            ' A False result here is treated as a branch with a mutation.
            If RandomNumbers.PoissonZero(u * t2) = False Then
                'make a mutation
                LastAllele = LastAllele + 1
                NewAllele = LastAllele
            Else
                NewAllele = GeneticIDs(Anc)
            End If

            GeneticIDs(Node) = NewAllele
        Next


    End Sub

    ''' <summary>
    ''' Places mutations on distinct branches, with branches chosen in proportion to their length,
    ''' until exactly k alleles are seen at the (optionally flagged) tips. It then labels alleles by
    ''' branch.
    ''' </summary>
    Public Sub MutateK_IAM(ByVal k As Integer, Optional ByRef CountGene() As Boolean = Nothing)

        Dim i, tmpNAllelesAtTips, NRemaining, PoisLambda_k, NEvents As Integer
        Dim node, Anc, NewAllele, BranchAllele As Integer
        Dim BranchLength, BigLength, t1, t2, U1, Cum As Double
        Dim BranchProbability(), PoissonLambda(), CumSum As Double
        Dim DoneMutation() As Boolean, NTips As Integer

        ' Arrays hold NNodes+1 entries. Entries for the root and beyond keep probability 0 and so
        ' are never selected.
        ReDim BranchProbability(NNodes)
        ReDim DoneMutation(NNodes)

        '~~~~ Set up to check if mutation history is valid ~~~~
        NTips = ((NNodes + 1) / 2)

        '~~~~ Calculate branch lengths and set up mutation ~~~~
        NRemaining = k - 1

        ' Every non-root branch length is its parent's time minus its own time.
        For node = 0 To NNodes - 2
            t1 = Times(node)
            Anc = Ancestors(node)
            t2 = Times(Anc)
            BranchLength = t2 - t1
            ' A zero-length branch could never receive a mutation, so it raises.
            If BranchLength = 0 Then Err.Raise(9999, , "Tree has branch length of zero.")
            BigLength = BigLength + BranchLength
            BranchProbability(node) = BranchLength
        Next
        CumSum = 0

        ' Lengths become probabilities; their sum is checked against 1 within 1e-6.
        For node = 0 To NNodes - 2
            BranchProbability(node) = BranchProbability(node) / BigLength
            CumSum = CumSum + BranchProbability(node)
        Next
        If Math.Abs(CumSum - 1) > 0.000001 Then Err.Raise(9999)

        For node = 0 To NNodes - 1
            GeneticIDs(node) = -1
        Next

        ' Each outer pass adds NRemaining more mutations, then recounts the alleles at the tips.
        Do
            For i = 1 To NRemaining
                Do
                    U1 = RandomNumbers.RandomDouble()
                    Cum = 0
                    ' Draws a branch by the inverse cumulative method, summing probabilities from
                    ' the highest index down. A branch that already has a mutation triggers a
                    ' redraw.
                    For node = NNodes - 1 To 0 Step -1
                        Cum = Cum + BranchProbability(node)
                        If U1 < Cum Then
                            If DoneMutation(node) = True Then
                                Continue Do
                            Else
                                'make the mutation
                                NewAllele = NewAllele + 1
                                GeneticIDs(node) = NewAllele
                                DoneMutation(node) = True
                                Exit Do
                            End If
                        End If

                    Next

                    Err.Raise(9999, , "Can't decide  where to place mutation.")
                    Exit Do
                Loop

            Next
            'give all remaining nodes the same allele
            GeneticIDs(NNodes - 1) = 0
            BranchAllele = 0
            ' Alleles are relabelled on every pass. The root is 0, unmutated branches copy their
            ' parent, and each mutated branch gets the next counter value.
            For node = NNodes - 2 To 0 Step -1
                If DoneMutation(node) = False Then
                    GeneticIDs(node) = GeneticIDs(Ancestors(node))
                Else
                    BranchAllele = BranchAllele + 1
                    GeneticIDs(node) = BranchAllele
                End If
            Next


            tmpNAllelesAtTips = NAllelesAtTreeTips(CountGene)
            ' One extra mutated branch splits at most one tip class in two, so the count rises by
            ' at most one per mutation. Each pass therefore asks for exactly the shortfall.
            If tmpNAllelesAtTips >= k Then Exit Do Else NRemaining = k - tmpNAllelesAtTips

        Loop

        tmpNAllelesAtTips = NAllelesAtTreeTips(CountGene)

        ' Checks that the stopping count is exactly k.
        If tmpNAllelesAtTips <> k Then Err.Raise(9999)


    End Sub

    Public Sub MutateK_SSM(ByVal k As Integer, Optional ByVal CountGene() As Boolean = Nothing)

        Dim Node, Anc, NAllelesAtTips, NRemaining, PoisLambda_k As Integer
        Dim i, j, NAlleles_k, calls As Integer
        Dim BranchLength, BigLength, t1, t2, U1, Cum As Double
        Dim BranchProbability() As Double, PoissonLambda(), CumSum As Double
        Dim Mutation() As Integer '= +1/-1
        Err.Raise(9999, , "this module hasn't been modified to accomodate 'CountGene'")

        ReDim BranchProbability(NNodes)
        ReDim Mutation(NNodes)


        '~~~~ Calculate branch lengths and set up mutation ~~~~
        NRemaining = k - 1

        For i = 1 To NNodes - 1
            t1 = Times(i)
            j = Ancestors(i)
            t2 = Times(j)
            BranchLength = t2 - t1
            BigLength = BigLength + BranchLength
            BranchProbability(i) = BranchLength
            If BranchProbability(i) < 0 Then Err.Raise(9999)
        Next

        For i = 1 To NNodes - 1
            BranchProbability(i) = BranchProbability(i) / BigLength
            CumSum = CumSum + BranchProbability(i)
        Next
        If Math.Abs(CumSum - 1) > 0.0000001 Then Err.Raise(9999)

        For i = 1 To NNodes
            GeneticIDs(i) = 0
        Next

        GeneticIDs(NNodes) = 100

        Do


            NAlleles_k = NAlleles_k + NRemaining
            For j = 1 To NRemaining
                U1 = RandomNumbers.RandomDouble()
                Cum = 0
                For i = NNodes - 1 To 1 Step -1
                    Cum = Cum + BranchProbability(i)
                    If U1 < Cum Then
                        If RandomNumbers.RandomDouble() < 0.5 Then
                            Mutation(i) = Mutation(i) + 1
                        Else
                            Mutation(i) = Mutation(i) - 1
                        End If
                        GoTo 100 'break out of the node loop

                    End If
                Next
                Err.Raise(9999, , "Can't decide  where to place mutation.")
100:
            Next

            For i = NNodes - 1 To 1 Step -1
                Anc = Ancestors(i)
                GeneticIDs(i) = GeneticIDs(Anc) + Mutation(i)
            Next

            NAllelesAtTips = NAllelesAtTreeTips((CountGene))
            If NAllelesAtTips >= k Then Exit Do Else NRemaining = k - NAllelesAtTips

        Loop

        calls = calls + 1
        MsgBox(NAlleles_k & " mutations in " & calls & " calls ")
        MsgBox(1 / (Times(NNodes) / NAlleles_k))
        NAlleles_k = 0


    End Sub

    ''' <summary>
    ''' IDs are renumbered in order of first appearance over the node indices. Tips come first, so
    ''' tip alleles take 0..m-1, and the largest tip ID plus 1 equals m.
    ''' </summary>
    Public Function RenumberTreeTips() As Integer
        'renumbers the genetic ID numbers so they are contiguous and returns the number of
        'alleles in the sample

        Dim i, q, y, n, MaxN As Integer

        Dim IDs() As Integer, UsedID() As Boolean

        '~~~~ Give undefined elements a new value ~~~~
        ReDim IDs(1000 + NNodes - 1)
        ReDim UsedID(1000 + NNodes - 1)

        For i = 0 To NNodes - 1
            y = GeneticIDs(i)
            ' The first time an old ID is seen, it gets the next new number; later nodes with that
            ' ID reuse it.
            If UsedID(y) = False Then
                UsedID(y) = True
                MaxN = MaxN + 1
                IDs(y) = MaxN - 1
            End If
            GeneticIDs(i) = IDs(y)
        Next

        ' Example: tips 7,3,7 and an internal node 9 become 0,1,0 and 2, so this returns 2.
        MaxN = 0
        For i = 0 To NTips() - 1
            If GeneticIDs(i) > MaxN Then MaxN = GeneticIDs(i)
        Next
        MaxN = MaxN + 1

        Return MaxN

    End Function

    ''' <summary>
    ''' Structured coalescent with migration. It draws exponential waiting times for the total rate
    ''' of coalescence and migration, then picks one event in proportion to its share, until only
    ''' the root lineage remains.
    ''' </summary>
    Public Function NewCoalescentTree_Migration(MigHist As CMigrationHistory) As Boolean

        Dim LastNodeNumber, NewNodeNumber, NSamples, Pop1 As Integer
        Dim NAlleles, NCoalescentEvents As Integer
        Dim z, MigRateExchangeProb, CoalRate, CoalWaitTime, CoalesceRate, CoalTime As Double
        Dim BigSum, t, Cum, U1, HapsWillFollow As Double
        Dim FracSize(), CumSum As Double
        Dim Locus, NLoci As Integer, Ne(), PopSize As Integer
        Dim m(,) As Double, NGenesPerSample(), NAlleles_Total, NCoalEvents_Total As Integer
        Dim MostRecentCommonNode As Integer
        Dim RandomNumber As Double
        Dim NNodesTotal As Integer
        Dim NNodesInPop() As Integer
        Dim NodesToCoalesce(,) As Integer
        Dim Pop2 As Integer
        Dim X, NodeNumber, i As Integer


        '~~~~ calculate PopSize, Ne, SumNe, m-value, and NGenesPerSample ~~~~
        NSamples = MigHist.NSamples
        ' NGenesPerSample, Ne and M are all read from MigHist; Ne(0) is the reference size used
        ' for time scaling.
        NGenesPerSample = MigHist.NGenesPerSample
        Ne = MigHist.Ne
        PopSize = Ne(0)
        m = MigHist.M

        NAlleles_Total = ArrayProcedures.Arrays_Sum(NGenesPerSample)
        ReDim NNodesInPop(NSamples - 1)
        ' Each population row has room for every lineage, because migration can gather them all
        ' into one population.
        ReDim NodesToCoalesce(NSamples - 1, NAlleles_Total - 1)
        ' Row p's first NNodesInPop(p) slots hold live lineage numbers; -1 marks empty slots.
        ArrayProcedures.FillArray(NodesToCoalesce, -1)
        NodeNumber = 0
        For Pop1 = 0 To NSamples - 1
            For X = 0 To NGenesPerSample(Pop1) - 1
                NodesToCoalesce(Pop1, X) = NodeNumber
                NodeNumber = NodeNumber + 1
            Next
            NNodesInPop(Pop1) = NGenesPerSample(Pop1)
        Next

        ' All node arrays are sized here, so PrepareTreeArrays is not used on this path.
        NNodesTotal = NAlleles_Total * 2 - 1
        NNodes = NNodesTotal

        ReDim Times(NNodesTotal - 1)
        ReDim Ancestors(NNodesTotal - 1)
        ReDim GeneticIDs(NNodesTotal - 1)
        ArrayProcedures.FillArray(Ancestors, -1)
        ArrayProcedures.FillArray(GeneticIDs, -1)

        ' FracSize gives each population's size relative to Ne(0), and it scales that population's
        ' coalescence rate.
        ReDim FracSize(NSamples - 1)

        i = 0
        For Pop1 = 0 To NSamples - 1
            FracSize(i) = Ne(Pop1) / Ne(0)
            i = i + 1
        Next

        ' New internal nodes are numbered after the tips, starting at NAlleles_Total.
        NodeNumber = NAlleles_Total - 1

        '~~~~ Enter loop to coalesce each node until all are coalesced ~~~~

        Do

            '~~~~ Calculate coalescent rate ~~~~
            CoalesceRate = 0
            For Pop1 = 0 To NSamples - 1
                If NNodesInPop(Pop1) > 1 Then
                    ' k lineages coalesce at k(k-1)/2 divided by the relative size. Example: 3
                    ' lineages with FracSize 1 give 3.
                    CoalesceRate = CoalesceRate + NNodesInPop(Pop1) * (NNodesInPop(Pop1) - 1) / (2 * FracSize(Pop1))
                End If
            Next

            '~~~~ Calculate exchange rate ~~~~
            For Pop1 = 0 To NSamples - 1
                ' Migration adds k * m * Ne(0) * 2 for each ordered pair. Example: 3 lineages with
                ' m=0.001 and Ne(0)=1000 give 6.
                For Pop2 = 0 To NSamples - 1
                    If Pop1 <> Pop2 Then
                        MigRateExchangeProb = m(Pop1, Pop2)
                        ' Back in time a lineage moves from Pop1 to Pop2 at m(Pop1, Pop2) per
                        ' generation, so at m(Pop1, Pop2) times 2 Ne(0) per time unit.
                        CoalesceRate = CoalesceRate + NNodesInPop(Pop1) * MigRateExchangeProb * PopSize * 4 * 0.5
                    End If
                Next
            Next

            '~~~~ Select Coalescence and/or Exchange Event ~~~~
            U1 = RandomNumbers.RandomDouble_NonZero()
            ' Inverse-CDF draw of an exponential time at the total rate. Multiplying by 2*Ne(0)
            ' then turns it into generations.
            CoalWaitTime = -1 * Math.Log(1 - U1) / CoalesceRate

            '~~~~ Enter coalescencE event or exchange event ~~~~
            CoalTime = CoalTime + CoalWaitTime * 2 * PopSize

            '~~~~ Refine interval that includes selcted event ~~~~
            U1 = RandomNumbers.RandomDouble()
            ' One uniform draw chooses the event: coalescence intervals are laid out first, then
            ' migration intervals, all as shares of the total rate.
            Cum = 0
            For Pop1 = 0 To NSamples - 1
                If NNodesInPop(Pop1) > 1 Then
                    BigSum = NNodesInPop(Pop1) * (NNodesInPop(Pop1) - 1) / 2
                    BigSum = BigSum / FracSize(Pop1)
                    BigSum = BigSum / CoalesceRate
                    Cum = Cum + BigSum
                    If Cum > 1.0000000001 Then Err.Raise(9999)
                    ' A coalescence creates the next node number, and the loop ends once that
                    ' number reaches the root index.
                    If Cum > U1 Then
                        'coalesce the two nodes
                        NodeNumber = NodeNumber + 1
                        CoalesceTwoNodes(Pop1, NNodesInPop, NodesToCoalesce, CoalTime, NodeNumber)
                        GoTo LoopDone
                    End If
                End If
            Next Pop1

            For Pop1 = 0 To NSamples - 1
                For Pop2 = 0 To NSamples - 1
                    If Pop1 <> Pop2 Then
                        MigRateExchangeProb = m(Pop1, Pop2)
                        ' This share must use the same scaling as the migration term in the rate
                        ' above, or the intervals would not add up to 1.
                        BigSum = MigRateExchangeProb * NNodesInPop(Pop1) * PopSize * 4 * 0.5 / CoalesceRate
                        Cum = Cum + BigSum
                        If Cum > 1.00000001 Then Err.Raise(9999)
                        If Cum > U1 Then

                            '~~~~ Move node from Pop1 to Pop2 ~~~~
                            MigrateNode(Pop1, Pop2, NNodesInPop, NodesToCoalesce)
                            GoTo LoopDone

                        End If
                    End If
                Next Pop2
            Next Pop1
            ' Reached only when rounding leaves U1 beyond the summed intervals.
            Err.Raise(9999, , "No event was selected.")
LoopDone:

        Loop While NodeNumber <> NNodesTotal - 1

    End Function

    ''' <summary>
    ''' Isolation model: coalescence runs within the current populations. At each period boundary,
    ''' ancestral populations absorb their descendants and drawing starts again.
    ''' </summary>
    Public Function NewCoalescentTree_Isolation(IsoHist As CIsolationHistory) As Boolean
        'this program produces a GeneTree according to the Isolation history in arg

        '~~~~ Initialize different variables ~~~~

        Dim LastNodeNumber, NewNodeNumber, NSamples, Pop1 As Integer
        Dim NAlleles_Total, NCoalEvents_Total As Integer
        Dim NAlleles, NCoalescentEvents As Integer
        Dim z, MigRateExchangeProb, CoalRate, CoalWaitTime, CoalesceRate, CoalTime As Double
        Dim BigSum, t, Cum, U1, HapsWillFollow As Double
        Dim CumSum As Double
        Dim locus, NLoci As Integer
        Dim MostRecentCommonNode As Integer

        Dim RandomNumber As Double
        Dim NewNodeTimePeriod As Integer
        Dim NNodesInPop() As Integer
        Dim NodesToCoalesce(,) As Integer
        Dim pop, NSamplePopulations, NodeNumber, NPopsTotal, Ne, NNodesTotal, i As Integer

        Dim AncestralPop As CIsolationHistory.AncestralPopulation


        ' One Ne is used for every population in this model.
        With IsoHist
            NSamples = .NSamples
            Ne = .Ne
            NPopsTotal = .NPopsTotal
        End With

        NAlleles_Total = ArrayProcedures.Arrays_Sum(IsoHist.SampleSizes)
        NNodesTotal = 2 * NAlleles_Total - 1


        '....set up arrays
        ReDim NodesToCoalesce(NPopsTotal - 1, NAlleles_Total - 1)
        ArrayProcedures.FillArray(NodesToCoalesce, -1)

        ' Sample populations fill rows 0..NSamples-1, while ancestral rows start empty.
        NodeNumber = 0 '(setup_NodestoCoalesce)
        ReDim NNodesInPop(NPopsTotal - 1)
        For pop = 0 To NSamples - 1
            NNodesInPop(pop) = IsoHist.SampleSizes(pop)
            For i = 0 To NNodesInPop(pop) - 1
                NodesToCoalesce(pop, i) = NodeNumber
                NodeNumber = NodeNumber + 1
            Next
        Next

        ' Requires NNodes to be 0 on entry, because PrepareTreeArrays raises otherwise.
        PrepareTreeArrays(IsoHist.NSamples, IsoHist.SampleSizes)


        '~~~~ Enter loop to coalesce each node until all are coalesced ~~~~
        NodeNumber = NAlleles_Total - 1
        Do

            '~~~~ Calculate coalescent rate ~~~~
            CoalesceRate = 0
            ' Only within-population coalescence contributes here; nothing migrates.
            For Pop1 = 0 To NPopsTotal - 1
                If NNodesInPop(Pop1) > 1 Then
                    CoalesceRate = CoalesceRate + NNodesInPop(Pop1) * (NNodesInPop(Pop1) - 1) / 2
                End If
            Next

            '~~~~ Select Coalescence and/or Exchange Event ~~~~
            If CoalesceRate > 0 Then
                U1 = RandomNumbers.RandomDouble_NonZero()
                CoalWaitTime = -1 * Math.Log(1 - U1) / CoalesceRate
                CoalTime = CoalTime + CoalWaitTime * 2 * Ne
                ' If the drawn time stays inside the current period, it is used. Otherwise the
                ' draw is thrown away, which is allowed because the exponential has no memory.
                If CurrentTimePeriod(IsoHist.TimePeriods, CoalTime) <= NewNodeTimePeriod Then GoTo CoalesceInPeriod
            End If


            ' Time jumps to the start of the next period, and every ancestral population for that
            ' period absorbs its descendants.
            NewNodeTimePeriod = NewNodeTimePeriod + 1
            CoalTime = IsoHist.TimePeriods(NewNodeTimePeriod)
            For Each AncestralPop In IsoHist.AncestralPopulations
                If AncestralPop.TimePeriod = NewNodeTimePeriod Then
                    CombinePops(AncestralPop, NNodesInPop, NodesToCoalesce)
                End If
            Next

            ' Rates are recomputed with the new population layout.
            Continue Do

CoalesceInPeriod:
            '~~~~ Refine interval that includes selcted event ~~~~
            U1 = RandomNumbers.RandomDouble()
            ' The population to coalesce in is chosen in proportion to its pair count k(k-1)/2.
            Cum = 0
            For Pop1 = 0 To NPopsTotal - 1
                If NNodesInPop(Pop1) > 1 Then
                    BigSum = NNodesInPop(Pop1) * (NNodesInPop(Pop1) - 1) / 2
                    BigSum = BigSum / CoalesceRate
                    Cum = Cum + BigSum
                    If Cum > 1.0000000001 Then Err.Raise(9999)
                    If Cum > U1 Then
                        'coalesce the two nodes
                        NodeNumber = NodeNumber + 1
                        CoalesceTwoNodes(Pop1, NNodesInPop, NodesToCoalesce, CoalTime, NodeNumber)
                        Exit For
                    End If
                End If
            Next
        Loop While NodeNumber <> NNodesTotal - 1

    End Function

    ''' <summary>
    ''' Returns the last period whose start is at or before Gen. Example: starts {0,100,500} and Gen
    ''' 250 give 1.
    ''' </summary>
    Private Function CurrentTimePeriod(ByRef TimePeriods() As Integer, ByVal Gen As Double) As Integer
        'given a generation and time periods, returns the current timeperiod

        '~~~~ TimePeriods(i) is the shortest generation that is in time period i.
        '~~~~ TimePeriods(0) has to be zero

        Dim T, NTimePeriods As Integer

        NTimePeriods = TimePeriods.Length

        For T = NTimePeriods - 1 To 0 Step -1
            If Gen >= TimePeriods(T) Then Return T
        Next

        ' Only reached when Gen is below TimePeriods(0).
        Err.Raise(9999, , "Can't decide which timeperiod generation " & Gen & " is in.")

    End Function

    ''' <summary>
    ''' Joins two distinct random lineages of one population under node NewNodeNumber at time Gen,
    ''' then shrinks that population's list by one.
    ''' </summary>
    Public Sub CoalesceTwoNodes(ByRef pop As Integer, ByRef N() As Integer, ByRef NodesToCoalesce(,) As Integer, ByVal Gen As Double, ByVal NewNodeNumber As Integer)
        '~~~~ Select nodes to coalesce, enter them in tree, and update
        '~~~~       NodesToCoalesce list

        Dim SelectedNode1, SelectedNode2, NodeStore As Integer
        Dim SelectedNodeGeneticID1, SelectedNodeGeneticID2 As Integer


        '....verify that N(pop)>=2
        If N(pop) < 2 Then Err.Raise("9999", , "Program is trying to coalesce two nodes, but only one if available.")

        '....Randomly select node 1 from the array NodesToCoalesce.
        '....(Actually, it randomly chooses an index.
        '....(SelectedNode1 is in the first position of the array not the index)
        SelectedNode1 = RandomNumbers.RandomInteger(0, N(pop) - 1)

        'Code asumes that SelectedNode1 is in the first slot of the array
        SelectedNodeGeneticID1 = NodesToCoalesce(pop, SelectedNode1)
        ' The first pick is swapped into slot 0, so the second pick, drawn from slots 1..N-1, is
        ' always a different lineage.
        NodeStore = NodesToCoalesce(pop, 0)
        NodesToCoalesce(pop, 0) = SelectedNodeGeneticID1
        NodesToCoalesce(pop, SelectedNode1) = NodeStore

        '....Randomly select node 2 from the array NodesToCoalesce
        SelectedNode2 = RandomNumbers.RandomInteger(1, N(pop) - 1)
        SelectedNodeGeneticID2 = NodesToCoalesce(pop, SelectedNode2)

        '....let's assign a 'time' to the node
        Times(NewNodeNumber) = Gen

        ' Each child must still be unjoined; a node joined twice would corrupt the tree.
        If Ancestors(SelectedNodeGeneticID1) <> -1 Then Err.Raise(9999)
        If Ancestors(SelectedNodeGeneticID2) <> -1 Then Err.Raise(9999)

        Ancestors(SelectedNodeGeneticID1) = NewNodeNumber
        Ancestors(SelectedNodeGeneticID2) = NewNodeNumber

        '....update NodesToCoalesce,
        '....note that NodesToCoalesce should be thought of as an array of linked lists.

        NodesToCoalesce(pop, 0) = NewNodeNumber
        ' The new node takes slot 0, and the last lineage fills the second child's slot. Example:
        ' [c,b,a,d], joining c and b as x, gives [x,d,a,-1].
        NodesToCoalesce(pop, SelectedNode2) = NodesToCoalesce(pop, N(pop) - 1)
        NodesToCoalesce(pop, N(pop) - 1) = -1
        ' N is ByRef, so the caller's count drops by one.
        N(pop) -= 1
    End Sub

    ''' <summary>
    ''' Moves one random lineage from SourcePop to the end of DestinationPop's list and updates both
    ''' counts through the ByRef array.
    ''' </summary>
    Public Sub MigrateNode(ByRef SourcePop As Integer, ByRef DestinationPop As Integer, ByRef N() As Integer, ByRef NodesToCoalesce(,) As Integer)
        'selects a Node in Pop Random and then migrate it from 'Pop1' to pop2.
        'So in MigtrateNode you are mirgating a node, not the number of pops migrating from pop to pop.  Pop = population

        Dim SelectedNode As Integer
        Dim NodeStore As Integer


        SelectedNode = RandomNumbers.RandomInteger(0, N(SourcePop) - 1)

        NodeStore = NodesToCoalesce(SourcePop, SelectedNode)
        ' The last live entry fills the gap, so the source list stays packed at the front.
        NodesToCoalesce(SourcePop, SelectedNode) = NodesToCoalesce(SourcePop, N(SourcePop) - 1)
        NodesToCoalesce(SourcePop, N(SourcePop) - 1) = -1
        ' Appended at the destination's current count, which is its first empty slot.
        NodesToCoalesce(DestinationPop, N(DestinationPop)) = NodeStore
        N(SourcePop) -= 1
        N(DestinationPop) += 1

    End Sub

    ''' <summary>
    ''' Moves every lineage of each descendant population into AncestralPop's row, filling it from
    ''' slot 0 in descendant order. Descendant rows are left empty with count 0.
    ''' </summary>
    Public Sub CombinePops(ByVal AncestralPop As CIsolationHistory.AncestralPopulation, ByRef N() As Integer, ByRef Nodes(,) As Integer)
        'this sub must combine itnto the ancestralpopulatin any populations that are left by other than by the combination of two junior populations.
        Dim pop, pop1, iNode, i As Integer
        Dim j As Integer, NodeStore As Integer

        pop = AncestralPop.PopIndex

        j = 0
        ' j keeps counting across all descendants, so their lineages are placed one after another.
        For Each i In AncestralPop.DescendantPopulations
            For iNode = 0 To N(i) - 1
                NodeStore = Nodes(i, iNode)
                Nodes(i, iNode) = -1
                Nodes(pop, j) = NodeStore
                j += 1
            Next
            ' The ancestral count grows by each descendant's count before that descendant is
            ' zeroed.
            N(pop) = N(pop) + N(i)
            N(i) = 0
        Next

    End Sub

End Class
