' Holds a set of sampled populations, one observed genetic distance per pair of samples, and a 0/1
' matrix showing which stream sections lie on the path between each pair. It fits a length to
' every section so that the sum of lengths along each path matches the observed distance. Data
' comes in either from OpenDataFile_BranchListFormat or from one of the three MakeSimulated
' routines. Each of these sets the sample count, section count, sample IDs, mDObs and
' mNetworkArray, and every other member reads those fields, so one of them must run first. All
' pairwise arrays share one pair order: (0,1), (0,2) … (0,n-1), (1,2) and so on.
' EstimateBranchLengths combines least squares, a downhill simplex search and backward
' elimination, and RSquared and GeneticDistancesFitted score a fitted length vector.
Imports prisanix

Public Class CStreamTree

    'Parameters
    Private mNSamples As Integer
    Private mNBranches As Integer

    'Variables
    Private mstrTitle As String
    Private mstrFileName As String

    'Model Outputs
    Private mDObs() As Double
    ''' <summary>
    ''' Indexed (comparison, section) in the same row order as mDObs. A 1 means the section lies on
    ''' the path between that row's two samples and a 0 means it does not. The fitting and scoring
    ''' code relies on the 1 values when it sums section lengths along a path.
    ''' </summary>
    Private mNetworkArray(,) As Integer

    'Record keeping variables
    Private mComparisonIDs() As String
    Private mSampleIDS() As String


    ReadOnly Property Title() As String
        Get
            Return mstrTitle
        End Get
    End Property

    ReadOnly Property FileName() As String
        Get
            Return mstrFileName
        End Get
    End Property

    ReadOnly Property NSamples() As Integer
        Get
            Return mNSamples
        End Get
    End Property

    ReadOnly Property NBranches() As Integer
        Get
            Return mNBranches
        End Get
    End Property

    ReadOnly Property NComparisons() As Integer
        Get
            ' Number of unordered sample pairs, n(n-1)/2; for example 10 samples give 45 and a
            ' single sample gives 0. The / produces a Double that is converted back to Integer,
            ' and this is exact because n(n-1) is always even.
            Return mNSamples * (mNSamples - 1) / 2
        End Get
    End Property

    Public ReadOnly Property DObs() As Double()
        Get
            Return mDObs
        End Get
    End Property

    Public ReadOnly Property ComparisonIDs() As String()
        Get
            ComparisonIDs = mComparisonIDs
        End Get
    End Property


    Public ReadOnly Property SampleIDs() As String()
        Get
            SampleIDs = mSampleIDS
        End Get
    End Property


    Public ReadOnly Property NetworkArray() As Integer(,)
        Get
            Return mNetworkArray
        End Get
    End Property

    ''' <summary>
    ''' Builds a text listing of the network. It has the title, a blank line, then one row per
    ''' comparison with both sample IDs in padded columns, followed by the 1-based numbers of the
    ''' sections on that pair's path, each preceded by a tab.
    ''' </summary>
    Public Function NetworkToString() As String
        Dim strTemp As String = ""
        Dim iNComparisons As Integer
        Dim iMaxPopNameLength As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        ' Finds the longest sample ID so that both ID columns can be padded to the same width and
        ' the section lists line up.
        iMaxPopNameLength = 0
        For k = 0 To mNSamples - 1
            If (Me.mSampleIDS(k).Length > iMaxPopNameLength) Then
                iMaxPopNameLength = Me.mSampleIDS(k).Length
            End If
        Next

        strTemp = strTemp & Me.Title & vbNewLine
        strTemp = strTemp & vbNewLine

        iNComparisons = 0
        For k = 0 To Me.mNSamples - 1
            For j = k + 1 To Me.mNSamples - 1
                iNComparisons = iNComparisons + 1
                ' Each ID is padded to the longest length plus one. With IDs "A" and "Pop2" the
                ' width is 5, so the pair starts as "A    Pop2 ".
                strTemp = strTemp & Me.mSampleIDS(k).PadRight(iMaxPopNameLength + 1) & Me.mSampleIDS(j).PadRight(iMaxPopNameLength + 1)

                For i = 0 To mNBranches - 1
                    ' iNComparisons counts pairs in the same nested i<j order used when the arrays
                    ' were filled, so iNComparisons - 1 is that pair's row in NetworkArray.
                    If (Me.NetworkArray(iNComparisons - 1, i) = 1) Then
                        strTemp = strTemp & vbTab & CStr(i + 1)
                    End If
                Next
                ' A newline is added after every row except the last, so the returned text has no
                ' trailing line break.
                If (iNComparisons - 1 < Me.NComparisons - 1) Then
                    strTemp = strTemp & vbNewLine
                End If
            Next
        Next

        Return strTemp
    End Function

    ''' <summary>
    ''' Expands the flat mDObs vector into a symmetric NSamples-by-NSamples matrix. The diagonal
    ''' stays at the Double default of 0 because it is never assigned.
    ''' </summary>
    Public Function GeneticDistanceMatrix() As Double(,)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim mat(0 To Me.NSamples - 1, 0 To Me.NSamples - 1) As Double

        k = 0
        For i = 0 To mNSamples - 1
            For j = i + 1 To mNSamples - 1
                ' k walks the same pair order as mDObs. With 3 samples, (0,1) takes DObs(0), (0,2)
                ' takes DObs(1) and (1,2) takes DObs(2), and each value is written to both (i,j)
                ' and (j,i).
                k = k + 1
                mat(i, j) = Me.DObs(k - 1)
                mat(j, i) = Me.DObs(k - 1)
            Next
        Next

        GeneticDistanceMatrix = mat
    End Function
    ''' <summary>
    ''' Builds a fixed 10-sample, 14-section test network. It turns hand-set section lengths into a
    ''' migration matrix, simulates genotypes under that matrix, and stores the pairwise theta
    ''' values as mDObs alongside the matching network rows.
    ''' </summary>
    Public Sub MakeSimulatedStreamTree()

        'PURPOSE: Construct imaginary Stream Tree object for debugging.

        Dim mySIM As New CMigrationHistory
        Dim i As Integer
        Dim k, j As Integer
        Dim arrNe() As Integer = {1000, 1000, 1000, 1000, 1000, 1000, 1000, 1000, 1000, 1000}
        Dim arrNGenesPerSample() As Integer = {100, 100, 100, 100, 100, 100, 100, 100, 100, 100}
        Dim m(,) As Double
        Dim network(,,) As Integer
        Dim popA, popB, popC, popD, popE, popF, popG, popH, popI, popJ As Integer
        Dim z As Double
        Dim objGenotypes As CGenotypesInSamples
        Dim thetas(,) As Double
        Dim sw As Integer
        Dim branchlengths() As Double
        Dim r0 As Double
        Dim r2 As Double
        Dim r3 As Double


        ' The 10 entries in arrNe and arrNGenesPerSample must match this sample count, because
        ' both arrays are handed to the simulation together with NSamples.
        Me.mNSamples = 10
        Me.mNBranches = 14
        ReDim Me.mSampleIDS(0 To Me.mNSamples - 1)
        For i = 0 To Me.mNSamples - 1
            Me.mSampleIDS(i) = CStr(i)
        Next

        ' network(i, j, k) is 1 when section k lies between samples i and j; the first two indexes
        ' cover both orders of a pair.
        ReDim network(0 To mNSamples - 1,
                                  0 To mNSamples - 1,
                                  0 To Me.mNBranches - 1)

        popA = 0
        popB = 1
        popC = 2
        popD = 3
        popE = 4
        popF = 5
        popG = 6
        popH = 7
        popI = 8
        popJ = 9

        ' Only the i<j half is written here. Section numbers in the trailing notes are 1-based,
        ' while the third index is 0-based, so "sections 1 3" are indexes 0 and 2.
        network(popA, popB, 0) = 1 : network(popA, popB, 2) = 1  'A to B = sections 1 3
        network(popA, popC, 0) = 1 : network(popA, popC, 1) = 1 : network(popA, popC, 2) = 1  'A to C = sections 1 2 3
        network(popA, popD, 0) = 1 : network(popA, popD, 3) = 1 : network(popA, popD, 4) = 1  'A to D = sections 1 4 5
        network(popA, popE, 0) = 1 : network(popA, popE, 3) = 1 : network(popA, popE, 5) = 1 : network(popA, popE, 6) = 1 'A to E = sections 1 4 6 7
        network(popA, popF, 0) = 1 : network(popA, popF, 3) = 1 : network(popA, popF, 5) = 1 : network(popA, popF, 6) = 1 : network(popA, popF, 7) = 1 'A to F = sections 1 4 6 7 8
        network(popA, popG, 0) = 1 : network(popA, popG, 3) = 1 : network(popA, popG, 5) = 1 : network(popA, popG, 8) = 1 : network(popA, popG, 9) = 1 'A to G = sections 1 4 6 9 10
        network(popA, popH, 0) = 1 : network(popA, popH, 3) = 1 : network(popA, popH, 5) = 1 : network(popA, popH, 8) = 1 : network(popA, popH, 10) = 1 : network(popA, popH, 11) = 1  'A to H = sections 1 4 6 9 11 12
        network(popA, popI, 0) = 1 : network(popA, popI, 3) = 1 : network(popA, popI, 5) = 1 : network(popA, popI, 8) = 1 : network(popA, popI, 10) = 1 : network(popA, popI, 11) = 1 : network(popA, popI, 12) = 1 'A to I = sections 1 4 6 9 11 12 13
        network(popA, popJ, 0) = 1 : network(popA, popJ, 3) = 1 : network(popA, popJ, 5) = 1 : network(popA, popJ, 8) = 1 : network(popA, popJ, 10) = 1 : network(popA, popJ, 13) = 1 'A to J = sections 1 4 6 9 11 14

        network(popB, popC, 1) = 1  'B to C = section 2
        network(popB, popD, 2) = 1 : network(popB, popD, 3) = 1 : network(popB, popD, 4) = 1 'B to D = sections 3 4 5
        network(popB, popE, 2) = 1 : network(popB, popE, 3) = 1 : network(popB, popE, 5) = 1 : network(popB, popE, 6) = 1 'B to E = sections 3 4 6 7
        network(popB, popF, 2) = 1 : network(popB, popF, 3) = 1 : network(popB, popF, 5) = 1 : network(popB, popF, 6) = 1 : network(popB, popF, 7) = 1 'B to F = sections 3 4 6 7 8
        network(popB, popG, 2) = 1 : network(popB, popG, 3) = 1 : network(popB, popG, 5) = 1 : network(popB, popG, 8) = 1 : network(popB, popG, 9) = 1  'B to G = sections 3 4 6 9 10
        network(popB, popH, 2) = 1 : network(popB, popH, 3) = 1 : network(popB, popH, 5) = 1 : network(popB, popH, 8) = 1 : network(popB, popH, 10) = 1 : network(popB, popH, 11) = 1 'B to H = sections 3 4 6 9 11 12
        network(popB, popI, 2) = 1 : network(popB, popI, 3) = 1 : network(popB, popI, 5) = 1 : network(popB, popI, 8) = 1 : network(popB, popI, 10) = 1 : network(popB, popI, 11) = 1 : network(popB, popI, 12) = 1  'B to I = sections 3 4 6 9 11 12 13
        network(popB, popJ, 2) = 1 : network(popB, popJ, 3) = 1 : network(popB, popJ, 5) = 1 : network(popB, popJ, 8) = 1 : network(popB, popJ, 10) = 1 : network(popB, popJ, 13) = 1 'B to J = sections 3 4 6 9 11 14

        network(popC, popD, 1) = 1 : network(popC, popD, 2) = 1 : network(popC, popD, 3) = 1 : network(popC, popD, 4) = 1 'C to D = sections 2 3 4 5
        network(popC, popE, 1) = 1 : network(popC, popE, 2) = 1 : network(popC, popE, 3) = 1 : network(popC, popE, 5) = 1 : network(popC, popE, 6) = 1  'C to E = sections 2 3 4 6 7
        network(popC, popF, 1) = 1 : network(popC, popF, 2) = 1 : network(popC, popF, 3) = 1 : network(popC, popF, 5) = 1 : network(popC, popF, 6) = 1 : network(popC, popF, 7) = 1  'C to F = sections 2 3 4 6 7 8
        network(popC, popG, 1) = 1 : network(popC, popG, 2) = 1 : network(popC, popG, 3) = 1 : network(popC, popG, 5) = 1 : network(popC, popG, 8) = 1 : network(popC, popG, 9) = 1 'C to G = sections 2 3 4 6 9 10
        network(popC, popH, 1) = 1 : network(popC, popH, 2) = 1 : network(popC, popH, 3) = 1 : network(popC, popH, 5) = 1 : network(popC, popH, 8) = 1 : network(popC, popH, 10) = 1 : network(popC, popH, 11) = 1 'C to H = sections 2 3 4 6 9 11 12
        network(popC, popI, 1) = 1 : network(popC, popI, 2) = 1 : network(popC, popI, 3) = 1 : network(popC, popI, 5) = 1 : network(popC, popI, 8) = 1 : network(popC, popI, 10) = 1 : network(popC, popI, 11) = 1 : network(popC, popI, 12) = 1 'C to I = sections 2 3 4 6 9 11 12 13
        network(popC, popJ, 1) = 1 : network(popC, popJ, 2) = 1 : network(popC, popJ, 3) = 1 : network(popC, popJ, 5) = 1 : network(popC, popJ, 8) = 1 : network(popC, popJ, 10) = 1 : network(popC, popJ, 13) = 1 'C to J = sections 2 3 4 6 9 11 14

        network(popD, popE, 4) = 1 : network(popD, popE, 5) = 1 : network(popD, popE, 6) = 1  'D to E = sections 5 6 7
        network(popD, popF, 4) = 1 : network(popD, popF, 5) = 1 : network(popD, popF, 6) = 1 : network(popD, popF, 7) = 1 'D to F = sections 5 6 7 8
        network(popD, popG, 4) = 1 : network(popD, popG, 5) = 1 : network(popD, popG, 8) = 1 : network(popD, popG, 9) = 1 'D to G = sections 5 6 9 10
        network(popD, popH, 4) = 1 : network(popD, popH, 5) = 1 : network(popD, popH, 8) = 1 : network(popD, popH, 10) = 1 : network(popD, popH, 11) = 1 'D to H = sections 5 6 9 11 12
        network(popD, popI, 4) = 1 : network(popD, popI, 5) = 1 : network(popD, popI, 8) = 1 : network(popD, popI, 10) = 1 : network(popD, popI, 11) = 1 : network(popD, popI, 12) = 1 'D to I = sections 5 6 9 11 12 13
        network(popD, popJ, 4) = 1 : network(popD, popJ, 5) = 1 : network(popD, popJ, 8) = 1 : network(popD, popJ, 10) = 1 : network(popD, popJ, 13) = 1 'D to J = sections 5 6 9 11 14

        network(popE, popF, 7) = 1 'E to F = section 8
        network(popE, popG, 6) = 1 : network(popE, popG, 8) = 1 : network(popE, popG, 9) = 1 'E to G = sections 7 9 10
        network(popE, popH, 6) = 1 : network(popE, popH, 8) = 1 : network(popE, popH, 10) = 1 : network(popE, popH, 11) = 1 'E to H = sections 7 9 11 12
        network(popE, popI, 6) = 1 : network(popE, popI, 8) = 1 : network(popE, popI, 10) = 1 : network(popE, popI, 11) = 1 : network(popE, popI, 12) = 1 'E to I = sections 7 9 11 12 13
        network(popE, popJ, 6) = 1 : network(popE, popJ, 8) = 1 : network(popE, popJ, 10) = 1 : network(popE, popJ, 13) = 1 'E to J = sections 7 9 11 14

        network(popF, popG, 7) = 1 : network(popF, popG, 6) = 1 : network(popF, popG, 8) = 1 : network(popF, popG, 9) = 1  'F to G = sections 7 8 9 10
        network(popF, popH, 7) = 1 : network(popF, popH, 6) = 1 : network(popF, popH, 8) = 1 : network(popF, popH, 10) = 1 : network(popF, popH, 11) = 1  'F to H = sections 7 8 9 11 12
        network(popF, popI, 7) = 1 : network(popF, popI, 6) = 1 : network(popF, popI, 8) = 1 : network(popF, popI, 10) = 1 : network(popF, popI, 11) = 1 : network(popF, popI, 12) = 1  'F to I = sections 7 8 9 11 12 13
        network(popF, popJ, 7) = 1 : network(popF, popJ, 6) = 1 : network(popF, popJ, 8) = 1 : network(popF, popJ, 10) = 1 : network(popF, popJ, 13) = 1  'F to J = sections 7 8 9 11 14

        network(popG, popH, 9) = 1 : network(popG, popH, 10) = 1 : network(popG, popH, 11) = 1  'G to H = sections 10 11 12
        network(popG, popI, 9) = 1 : network(popG, popI, 10) = 1 : network(popG, popI, 11) = 1 : network(popG, popI, 12) = 1  'G to I = sections 10 11 12 13
        network(popG, popJ, 9) = 1 : network(popG, popJ, 10) = 1 : network(popG, popJ, 13) = 1  'G to J = sections 10 11 14

        network(popH, popI, 12) = 1 'H to I = section 13
        network(popH, popJ, 11) = 1 : network(popH, popJ, 13) = 1 'H to J = sections 12 14
        network(popI, popJ, 11) = 1 : network(popI, popJ, 12) = 1 : network(popI, popJ, 13) = 1 'I to J = sections 12 13 14

        'Fill in the rest

        For i = 0 To Me.mNSamples - 1
            ' Copies every 1 from (i, j) to (j, i) so both orders of a pair carry the same
            ' sections. Nothing is ever reset to 0, so the result is the union of the two halves.
            For j = 0 To mNSamples - 1
                For k = 0 To mNBranches - 1
                    If network(i, j, k) = 1 Then
                        network(j, i, k) = 1
                    End If
                Next
            Next
        Next

        z = 0
        ' Section lengths take the values 0, 1, 2 and 4. z is reused first as the zero length and
        ' later as the running path sum.
        r0 = 1
        r2 = 2
        r3 = 4

        ReDim branchlengths(0 To mNBranches - 1)
        branchlengths(0) = r2
        branchlengths(1) = r0
        branchlengths(2) = r2
        branchlengths(3) = z
        branchlengths(4) = r2
        branchlengths(5) = z
        branchlengths(6) = r3
        branchlengths(7) = r0
        branchlengths(8) = z
        branchlengths(9) = r2
        branchlengths(10) = z
        branchlengths(11) = r2
        branchlengths(12) = r0
        branchlengths(13) = r2

        ReDim m(0 To mNSamples - 1, 0 To mNSamples - 1)

        For i = 0 To mNSamples - 1
            For j = 0 To mNSamples - 1
                If (i <> j) Then
                    z = 0
                    For k = 0 To mNBranches - 1
                        z = z + network(i, j, k) * branchlengths(k)
                    Next
                    ' Migration rate between two samples is 10 raised to minus the summed length
                    ' of the sections between them. For A to B, sections at indexes 0 and 2 have
                    ' length 2 each, so z = 4 and m = 0.0001. The diagonal stays 0.
                    m(i, j) = 10 ^ (-z)
                End If
            Next
        Next

        ' Configures the migration history: the matrix built above, an IAM mutation model, 96
        ' loci, Ne of 1000 and 100 genes per sample, and a mutation rate of 0.0001.
        With mySIM
            .M = m
            .MutationModel = "IAM"
            .NLoci = 96
            .NSamples = mNSamples
            .Ne = arrNe
            .NGenesPerSample = arrNGenesPerSample
            .u = 0.0001
        End With

        objGenotypes = New CGenotypesInSamples
        objGenotypes.SimulateCoalescentData_Migration(mySIM)
        ' ThetaWCPairwise is read as a sample-by-sample matrix, and only its upper triangle (i<j)
        ' is used below.
        thetas = objGenotypes.ThetaWCPairwise()

        ' Flattens the upper triangles of thetas and network into mDObs and mNetworkArray using
        ' the shared pair order, with k counting rows from 0.
        ReDim Me.mDObs(0 To Me.NComparisons - 1)
        ReDim Me.mNetworkArray(0 To Me.NComparisons - 1, 0 To Me.mNBranches - 1)
        k = 0
        For i = 0 To Me.mNSamples - 1
            For j = i + 1 To Me.mNSamples - 1
                Me.mDObs(k) = thetas(i, j)
                For sw = 0 To mNBranches - 1
                    Me.mNetworkArray(k, sw) = network(i, j, sw)
                Next
                k = k + 1
            Next
        Next

    End Sub


    ''' <summary>
    ''' Builds an 8-sample, 13-section hierarchical test network in the same way as
    ''' MakeSimulatedStreamTree. It uses different section lengths, 4 loci, and an extra
    ''' counts-and-frequencies step before the pairwise theta is computed.
    ''' </summary>
    Public Sub MakeSimulatedStreamTree_Hierarchy8()

        'PURPOSE: Construct imaginary Stream Tree object for debugging.

        Dim mySIM As New CMigrationHistory
        Dim i As Integer
        Dim k, j As Integer
        Dim arrNe() As Integer = {1000, 1000, 1000, 1000, 1000, 1000, 1000, 1000}
        Dim arrNGenesPerSample() As Integer = {100, 100, 100, 100, 100, 100, 100, 100}
        Dim m(,) As Double
        Dim network(,,) As Integer
        Dim popA, popB, popC, popD, popE, popF, popG, popH As Integer
        Dim z As Double
        Dim objGenotypes As CGenotypesInSamples
        Dim thetas(,) As Double
        Dim sw As Integer
        Dim branchlengths() As Double
        Dim m0 As Double
        Dim r0 As Double
        Dim r2 As Double


        Me.mNSamples = 8
        Me.mNBranches = 13
        ReDim Me.mSampleIDS(0 To Me.mNSamples - 1)
        For i = 0 To Me.mNSamples - 1
            Me.mSampleIDS(i) = CStr(i)
        Next

        ReDim network(0 To mNSamples - 1,
                                  0 To mNSamples - 1,
                                  0 To Me.mNBranches - 1)
        'NOTE: Hierarchy-8 = A-B ... G-H

        popA = 0
        popB = 1
        popC = 2
        popD = 3
        popE = 4
        popF = 5
        popG = 6
        popH = 7


        ' As in the 10-sample version, only i<j entries are set and then mirrored below. Here the
        ' third index is the 0-based section, whatever the trailing notes say.
        network(popA, popB, 0) = 1 : network(popA, popB, 1) = 1  'A to B = sections 10,20
        network(popA, popC, 0) = 1 : network(popA, popC, 8) = 1 : network(popA, popC, 9) = 1 : network(popA, popC, 2) = 1  'A to C = sections 102311
        network(popA, popD, 0) = 1 : network(popA, popD, 8) = 1 : network(popA, popD, 9) = 1 : network(popA, popD, 3) = 1  'A to D = sections 102312
        network(popA, popE, 0) = 1 : network(popA, popE, 8) = 1 : network(popA, popE, 12) = 1 : network(popA, popE, 10) = 1 : network(popA, popE, 4) = 1  'A to E = sections 10131415
        network(popA, popF, 0) = 1 : network(popA, popF, 8) = 1 : network(popA, popF, 12) = 1 : network(popA, popF, 10) = 1 : network(popA, popF, 5) = 1  'A to F = sections 10131416
        network(popA, popG, 0) = 1 : network(popA, popG, 8) = 1 : network(popA, popG, 12) = 1 : network(popA, popG, 11) = 1 : network(popA, popG, 6) = 1  'A to G = sections 10131517
        network(popA, popH, 0) = 1 : network(popA, popH, 8) = 1 : network(popA, popH, 12) = 1 : network(popA, popH, 11) = 1 : network(popA, popH, 7) = 1  'A to H = sections 10131518


        network(popB, popC, 1) = 1 : network(popB, popC, 8) = 1 : network(popB, popC, 9) = 1 : network(popB, popC, 2) = 1  'B to C = sections 2103 11 12
        network(popB, popD, 1) = 1 : network(popB, popD, 8) = 1 : network(popB, popD, 9) = 1 : network(popB, popD, 3) = 1  'B to D = sections 2103 11 12
        network(popB, popE, 1) = 1 : network(popB, popE, 8) = 1 : network(popB, popE, 12) = 1 : network(popB, popE, 10) = 1 : network(popB, popE, 4) = 1  'B to E = sections 2103 15 16
        network(popB, popF, 1) = 1 : network(popB, popF, 8) = 1 : network(popB, popF, 12) = 1 : network(popB, popF, 10) = 1 : network(popB, popF, 5) = 1 'B to F = sections 2103 15 17
        network(popB, popG, 1) = 1 : network(popB, popG, 8) = 1 : network(popB, popG, 12) = 1 : network(popB, popG, 11) = 1 : network(popB, popG, 6) = 1  'B to G = sections 2103 16 18
        network(popB, popH, 1) = 1 : network(popB, popH, 8) = 1 : network(popB, popH, 12) = 1 : network(popB, popH, 11) = 1 : network(popB, popH, 7) = 1  'B to H = sections 2103 1619

        network(popC, popD, 2) = 1 : network(popC, popD, 3) = 1  'C to D = sections 213
        network(popC, popE, 2) = 1 : network(popC, popE, 9) = 1 : network(popC, popE, 12) = 1 : network(popC, popE, 10) = 1 : network(popC, popE, 4) = 1  'C to E = sections 2914 15
        network(popC, popF, 2) = 1 : network(popC, popF, 9) = 1 : network(popC, popF, 12) = 1 : network(popC, popF, 10) = 1 : network(popC, popF, 5) = 1  'C to F = sections 2914 16
        network(popC, popG, 2) = 1 : network(popC, popG, 9) = 1 : network(popC, popG, 12) = 1 : network(popC, popG, 11) = 1 : network(popC, popG, 6) = 1  'C to G = sections 2911 17
        network(popC, popH, 2) = 1 : network(popC, popH, 9) = 1 : network(popC, popH, 12) = 1 : network(popC, popH, 11) = 1 : network(popC, popH, 7) = 1  'C to H = sections 2911 18

        network(popD, popE, 3) = 1 : network(popD, popE, 9) = 1 : network(popD, popE, 12) = 1 : network(popD, popE, 10) = 1 : network(popD, popE, 4) = 1  'D to E = sections 3914 15
        network(popD, popF, 3) = 1 : network(popD, popF, 9) = 1 : network(popD, popF, 12) = 1 : network(popD, popF, 10) = 1 : network(popD, popF, 5) = 1 'D to F = sections 3914 16
        network(popD, popG, 3) = 1 : network(popD, popG, 9) = 1 : network(popD, popG, 12) = 1 : network(popD, popG, 11) = 1 : network(popD, popG, 6) = 1  'D to G = sections 3911 17
        network(popD, popH, 3) = 1 : network(popD, popH, 9) = 1 : network(popD, popH, 12) = 1 : network(popD, popH, 11) = 1 : network(popD, popH, 7) = 1  'D to H = sections 3911 18

        network(popE, popF, 4) = 1 : network(popE, popF, 5) = 1  'E to F = sections 4 5
        network(popE, popG, 4) = 1 : network(popE, popG, 10) = 1 : network(popE, popG, 11) = 1 : network(popE, popG, 6) = 1  'E to G = section 41017
        network(popE, popH, 4) = 1 : network(popE, popH, 10) = 1 : network(popE, popH, 11) = 1 : network(popE, popH, 7) = 1  'E to H = sections 41018

        network(popF, popG, 5) = 1 : network(popF, popG, 10) = 1 : network(popF, popG, 11) = 1 : network(popF, popG, 6) = 1  'F to G = sections 51017
        network(popF, popH, 5) = 1 : network(popF, popH, 10) = 1 : network(popF, popH, 11) = 1 : network(popF, popH, 7) = 1  'F to H = sections 51018

        network(popG, popH, 6) = 1 : network(popG, popH, 7) = 1 'G to H = sections 67

        'Fill in the rest

        For i = 0 To Me.mNSamples - 1
            ' Mirrors every 1 into the (j, i) position so that the migration loop can read either
            ' order of a pair.
            For j = 0 To mNSamples - 1
                For k = 0 To mNBranches - 1
                    If network(i, j, k) = 1 Then
                        network(j, i, k) = 1
                    End If
                Next
            Next
        Next


        'OK, now create some imaginary values of theta_B for each branch

        m0 = 0.5
        ' Sections 0 to 7 get length 0.5, sections 8 to 11 get 1, and section 12 gets 1.5. For
        ' example, A to E crosses 0, 8, 12, 10 and 4: 0.5 + 1 + 1.5 + 1 + 0.5 = 4.5, so m(A,E) =
        ' 10^-4.5, about 3.2e-5.
        r0 = 1
        r2 = 1.5

        ReDim branchlengths(0 To mNBranches - 1)
        branchlengths(0) = m0
        branchlengths(1) = m0
        branchlengths(2) = m0
        branchlengths(3) = m0
        branchlengths(4) = m0
        branchlengths(5) = m0
        branchlengths(6) = m0
        branchlengths(7) = m0
        branchlengths(8) = r0
        branchlengths(9) = r0
        branchlengths(10) = r0
        branchlengths(11) = r0
        branchlengths(12) = r2

        ReDim m(0 To mNSamples - 1, 0 To mNSamples - 1)


        For i = 0 To mNSamples - 1
            For j = 0 To mNSamples - 1
                If (i <> j) Then
                    z = 0
                    For k = 0 To mNBranches - 1
                        z = z + network(i, j, k) * branchlengths(k)
                    Next
                    ' Pairs that share fewer sections get larger rates. A to B crosses only
                    ' sections 0 and 1, so z = 1 and the rate is 0.1.
                    m(i, j) = 10 ^ (-z)
                End If
            Next
        Next


        With mySIM
            .M = m
            .MutationModel = "IAM"
            .NLoci = 4
            .NSamples = mNSamples
            .Ne = arrNe
            .NGenesPerSample = arrNGenesPerSample
            .u = 0.0001
        End With

        objGenotypes = New CGenotypesInSamples
        objGenotypes.SimulateCoalescentData_Migration(mySIM)
        ' This routine calls CalculateCountsFrequenciesSampleSizes after the simulation and before
        ' ThetaWCPairwise.
        objGenotypes.CalculateCountsFrequenciesSampleSizes()
        thetas = objGenotypes.ThetaWCPairwise()


        ' Copies the upper triangle into the flat per-comparison arrays in the shared pair order,
        ' as in the 10-sample routine.
        ReDim Me.mDObs(0 To Me.NComparisons - 1)
        ReDim Me.mNetworkArray(0 To Me.NComparisons - 1, 0 To Me.mNBranches - 1)
        k = 0
        For i = 0 To Me.mNSamples - 1
            For j = i + 1 To Me.mNSamples - 1
                Me.mDObs(k) = thetas(i, j)
                For sw = 0 To mNBranches - 1
                    Me.mNetworkArray(k, sw) = network(i, j, sw)
                Next
                k = k + 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a linear chain of mmNPops populations in which neighbouring populations are joined by
    ''' one section each. It simulates genotypes with the stepping-stone history set up on mySIM and
    ''' stores the pairwise values from Ds as the observed distances.
    ''' </summary>
    Public Sub MakeSimulatedStreamTree_LinearSS(ByVal mmNPops As Integer)
        'PURPOSE: Construct imaginary Stream Tree object for debugging.

        Dim mySIM As New CMigrationHistory
        Dim i, j, k, l As Integer
        Dim m(,) As Double
        Dim network(,,) As Integer
        Dim objGenotypes As CGenotypesInSamples
        Dim sw As Integer


        '=========================================================
        mySIM.MakeMigEvoHist_LinearSteppingStones(96,
                                                  200,
                                                  mmNPops,
                                                  1000,
                                                  0.001,
                                                  0.0001,
                                                  "IAM")

        ' A chain of n populations has n - 1 sections between neighbours, and the IDs are simply
        ' "0", "1", and so on.
        With Me
            .mNSamples = mmNPops
            .mNBranches = mmNPops - 1
            ReDim .mSampleIDS(0 To .mNSamples - 1)
            For i = 0 To mmNPops - 1
                .mSampleIDS(i) = CStr(i)
            Next
        End With

        ReDim network(0 To Me.mNSamples - 1,
                                  0 To Me.mNSamples - 1,
                                  0 To Me.mNBranches - 1)

        For i = 0 To Me.NSamples - 1
            For j = 0 To Me.NSamples - 1
                If i <> j Then
                    For sw = 0 To Me.NBranches - 1
                        ' Section sw joins population sw to population sw + 1, so a pair crosses
                        ' every section from the smaller index up to one below the larger. For
                        ' example, pair (2,5) gets sections 2, 3 and 4.
                        If sw >= Math.Min(i, j) And sw < Math.Max(i, j) Then
                            network(i, j, sw) = 1
                        End If
                    Next
                End If
            Next
        Next



        '--------------------------------------------------------
        objGenotypes = New CGenotypesInSamples
        objGenotypes.SimulateCoalescentData_Migration(mySIM)
        ' Distances here come from Ds rather than from a pairwise theta, and the same matrix is
        ' reused as m.
        m = objGenotypes.Ds()
        ' Appends global heterozygosity, overall theta and two pairwise distances to a log.
        ' Reading m(0, 7) requires mmNPops to be at least 8.
        WriteToDesktopLog2(objGenotypes.HexpGlobal & vbTab & objGenotypes.ThetaWC & vbTab & m(0, 1) & vbTab & m(0, 7) & vbNewLine)


        ReDim Me.mDObs(0 To Me.NComparisons - 1)
        ' Only the first mNBranches columns are copied below, so the final column of the
        ' mmNPops-wide array stays 0.
        ReDim Me.mNetworkArray(0 To Me.NComparisons - 1, 0 To mmNPops - 1)
        k = 0
        For i = 0 To Me.mNSamples - 1
            For j = i + 1 To Me.mNSamples - 1
                Me.mDObs(k) = m(i, j)
                For l = 0 To Me.mNBranches - 1
                    Me.mNetworkArray(k, l) = network(i, j, l)
                Next
                k = k + 1
            Next
        Next

    End Sub

    ''' <summary>
    ''' Reads a text file with TITLE, SAMPLES and NSECTIONS lines, followed by one line per sample
    ''' pair in the shared pair order. Each pair line holds the two IDs, the distance and the
    ''' 1-based section numbers. The method checks the parsed network for consistency and returns
    ''' False on any error or when the user declines a warning. Fields are overwritten as parsing
    ''' proceeds, so a False return can leave them partly filled.
    ''' </summary>
    Public Function OpenDataFile_BranchListFormat(Optional ByVal strPath As String = "") As Boolean
        Dim arr() As String
        Dim strText As String
        Dim i, iComparison, iSampleA, iSampleB, j, X, sw As Integer
        Dim strSample1ID As String
        Dim strSample2ID As String
        Dim strTemp2 As String
        Dim strTemp As String
        Dim blnBranchFound, blnNetworksAreIdentical As Boolean
        Dim blnImpossibleRelationship As Boolean
        Dim iSampleC As Integer

        Dim iDialogResult As DialogResult
        Dim iDialogResult2 As DialogResult

        Dim iNetCombination() As Integer = New Integer(0 To 2) {-1, -1, -1}

        ' With no path given the user is prompted for one. The file name is then recorded before
        ' any reading is attempted.
        If strPath = "" Then
            strPath = Files_GetFileNameToOpen("StreamTree (*.*)|*.*",
                                              "Name of file to open")
        End If

        mstrFileName = Strings_FileNameFromPath(strPath)

        If Files_ReadArrayFromFilePath(strPath, arr) = False Then
            MessageBox.Show("Unable to read this file into an array.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' The header keyword checks are case-insensitive because the first characters are
        ' upper-cased before comparing.
        If UCase(Left(arr(0), 5)) <> "TITLE" Then
            MessageBox.Show("The first line of the input file must begin with the text 'TITLE = '.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        If arr(0).LastIndexOf("=") = -1 Then
            MessageBox.Show("The first line of the input file must begin with the text 'TITLE = '.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Try
            mstrTitle = arr(0)
            ' Keeps the text after the last '='. LastIndexOf is 0-based and Mid is 1-based, so
            ' adding 2 starts just past the '='. For "TITLE = River", '=' is at index 6, Mid
            ' starts at position 8, which gives " River", and trimming gives "River".
            mstrTitle = Mid(mstrTitle, mstrTitle.LastIndexOf("=") + 2)
            Me.mstrTitle = mstrTitle.Trim(" "c, ControlChars.Tab)
        Catch
            MessageBox.Show("Unable to read title. It should be on the first line.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try

        '------------------------------
        If UCase(Left(arr(1), 7)) <> "SAMPLES" Then
            MessageBox.Show("The second line of the input file must begin with the text 'SAMPLES = '.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        If arr(1).LastIndexOf("=") = -1 Then
            MessageBox.Show("The second line of the input file must begin with the text 'SAMPLES = '.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Try
            strTemp = arr(1)
            strTemp = Mid(strTemp, strTemp.LastIndexOf("=") + 2)
            ' Sample IDs are split on commas and trimmed, and their count becomes the sample
            ' count. That count fixes how many pair lines follow and in what order.
            Me.mSampleIDS = strTemp.Split(CChar(","))
            mNSamples = Me.mSampleIDS.Length
            For i = 0 To mNSamples - 1
                Me.mSampleIDS(i) = Me.mSampleIDS(i).Trim
            Next
        Catch
            MessageBox.Show("Unable to read SAMPLES. This information should be on the second line.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try

        '----------------------
        If UCase(Left(arr(2), 9)) <> "NSECTIONS" Then
            MessageBox.Show("The third line of the input file must begin with the text 'NSECTIONS = '.",
                            "",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End If
        If arr(2).LastIndexOf("=") = -1 Then
            MessageBox.Show("The third line of the input file must begin with the text 'NSECTIONS = '.",
                            "",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End If
        Try
            strTemp = arr(2)
            strTemp = Mid(strTemp, strTemp.LastIndexOf("=") + 2)
            ' The section count is parsed with CInt; text that cannot be converted raises an
            ' error, which the Catch turns into a message.
            mNBranches = CInt(strTemp)
        Catch
            MessageBox.Show("Unable to read NSECTIONS. This information should be on the third line.",
                            "",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            Return False

        End Try

        ' Arrays are sized from the header counts before any pair line is read, so every later
        ' index depends on the SAMPLES and NSECTIONS values.
        ReDim Me.mDObs(0 To NComparisons - 1)
        ReDim Me.mNetworkArray(0 To NComparisons - 1, 0 To NBranches - 1)

        ' Symmetric per-sample copy of the network, used only by the three-sample consistency
        ' check at the end.
        Dim networkBySample(0 To mNSamples - 1, 0 To mNSamples - 1, 0 To mNBranches - 1) As Integer

        strSample1ID = ""
        strSample2ID = ""
        strTemp = ""
        strTemp2 = ""

        iComparison = 0
        For iSampleA = 0 To mNSamples - 1
            For iSampleB = iSampleA + 1 To mNSamples - 1
                iComparison = iComparison + 1
                X = iComparison - 1
                ' The k-th pair (1-based) is read from array element k + 2, that is, the file line
                ' after the three header lines. The first pair (0,1) is on the fourth line.
                i = iComparison + 2
                strText = arr(i)
                ' The first three tokens are the two IDs and the distance; the distance read also
                ' splits on commas. The rest of strText is then left for the section list.
                Strings_GetNextString(strText, strSample1ID, " ", ControlChars.Tab, "", "", "", "")
                Strings_GetNextString(strText, strSample2ID, " ", ControlChars.Tab, "", "", "", "")
                Strings_GetNextString(strText, strTemp2, " ", ControlChars.Tab, ",", "", "", "")
                ' Each line must name exactly the expected pair in the expected order. For samples
                ' a, b, c the lines must be "a b", "a c", "b c", and reversing a pair is rejected.
                If strSample1ID <> mSampleIDS(iSampleA) Then
                    MessageBox.Show("Problem reading the sample names on line " & (i + 1) & " of the file." &
                    vbNewLine & "The following text was expected:  " & mSampleIDS(iSampleA) & "  " & mSampleIDS(iSampleB) &
                    vbNewLine & "The following text was found:  " & strSample1ID & "  " & strSample2ID,
                 "STREAM TREE",
                 MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
                If strSample2ID <> mSampleIDS(iSampleB) Then
                    MessageBox.Show("Problem reading the sample names on line " & (i + 1) & " of the file." &
                    vbNewLine & "The following text was expected:  " & mSampleIDS(iSampleA) & "  " & mSampleIDS(iSampleB) &
                    vbNewLine & "The following text was found:  " & strSample1ID & "  " & strSample2ID,
                 "STREAM TREE",
                 MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If

                If IsNumeric(strTemp2) = False Then
                    MessageBox.Show("Can not find the genetic distance in line " & X + 4 & " of the file." &
                                     vbNewLine &
                           vbNewLine & "The file contrains the following text at that line:" &
                               vbNewLine & arr(X + 3),
                               "",
                               MessageBoxButtons.OK,
                               MessageBoxIcon.Exclamation)
                    Return False
                End If
                ' IsNumeric has already accepted the distance text, so the CDbl conversion here is
                ' guarded.
                Me.mDObs(X) = CDbl(strTemp2)


                Try
                    ' Reads section numbers until strText is empty, which relies on each call
                    ' shortening strText. The body runs once before the test, so at least one
                    ' token is read. A non-numeric token, or a number outside 1..NSECTIONS, raises
                    ' an error that the Catch reports.
                    Do
                        Strings_GetNextString(strText, strTemp, " ", ControlChars.Tab, "", "", "", "")
                        sw = CInt(strTemp) - 1
                        ' File section numbers are 1-based, so subtracting 1 gives the column;
                        ' section 1 goes to column 0.
                        mNetworkArray(X, sw) = 1
                        networkBySample(iSampleA, iSampleB, sw) = 1
                        networkBySample(iSampleB, iSampleA, sw) = 1
                    Loop Until strText = ""
                Catch
                    MessageBox.Show("Can not read the stream section numbers in " &
                               " line " & (X + 4) & " of the file." &
                               vbNewLine &
                               vbNewLine & "The file contains the following text at that line:" &
                               vbNewLine &
                               vbNewLine & arr(X + 3),
                               "",
                               MessageBoxButtons.OK,
                               MessageBoxIcon.Exclamation)
                    Return False
                End Try

            Next
        Next

        ' Warns, without failing, about any section that appears on no pair's path; the column for
        ' such a section stays all zero.
        For sw = 0 To mNBranches - 1
            blnBranchFound = False
            For X = 0 To NComparisons - 1
                If mNetworkArray(X, sw) = 1 Then
                    blnBranchFound = True
                    Exit For
                End If
            Next
            If blnBranchFound = False Then
                MessageBox.Show("Warning: branch " & CStr(sw + 1) & " was not found in the file. The program can still run, but the analysis may be affected by this.",
                                "STREAM TREE",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Next

        ' Compares every pair of rows. Two comparisons with identical section sets trigger a
        ' Yes/No prompt, and answering No aborts the load.
        For iComparison = 0 To Me.NComparisons - 1
            For i = iComparison + 1 To NComparisons - 1
                blnNetworksAreIdentical = True
                For j = 0 To NBranches - 1
                    If Me.mNetworkArray(iComparison, j) <> Me.mNetworkArray(i, j) Then
                        blnNetworksAreIdentical = False
                        Exit For
                    End If
                Next
                If blnNetworksAreIdentical = True Then
                    iDialogResult2 = MessageBox.Show("STREAMTREE has found two pairs of populations that have the same set of stream sections between them. This isn't necessarily a problem, but it is a little unusual. See comparison " & iComparison + 1 &
                                                     " and comparison " & i + 1 & " in your list of comparisons. (The easiest way to do this might be to copy and paste your input text file onto a spreadsheet)" &
                                                     vbNewLine & vbNewLine & "Was this intentional?",
                                                     "STREAM TREE",
                                                     MessageBoxButtons.YesNo,
                                                     MessageBoxIcon.Question)

                    If iDialogResult2 = DialogResult.No Then
                        Return False
                    Else
                        ' Exit For leaves only the inner loop, so after a Yes the scan carries on
                        ' with the next comparison and can prompt again.
                        Exit For
                    End If
                End If
            Next
        Next

        '====================
        'Check for impossible relationships between samples
        Do
            ' Steps through every unordered triple of samples. The triple starts as {-1, -1, -1},
            ' and the loop stops only when the first entry comes back as -1.
            NextCombination(iNetCombination, NSamples, 3)

            iSampleA = iNetCombination(0)
            iSampleB = iNetCombination(1)
            iSampleC = iNetCombination(2)


            If iSampleA = -1 Then
                Exit Do
            End If

            ' In a tree, any section lies on either none or exactly two of the three paths joining
            ' three samples. The four tests flag the other cases: exactly one of the three paths
            ' contains the section, or all three do.
            For i = 0 To NBranches - 1
                blnImpossibleRelationship = False
                'Population C is embedded within an edge of populations A and B.
                If networkBySample(iSampleA, iSampleB, i) = 0 And
                   networkBySample(iSampleA, iSampleC, i) = 1 And
                   networkBySample(iSampleB, iSampleC, i) = 0 Then
                    blnImpossibleRelationship = True
                End If
                'Population A is embedded within an edge of populations B and C.
                If networkBySample(iSampleA, iSampleB, i) = 1 And
                   networkBySample(iSampleA, iSampleC, i) = 0 And
                   networkBySample(iSampleB, iSampleC, i) = 0 Then
                    blnImpossibleRelationship = True
                End If
                'Population B is embedded within an edge of populations C and A.
                If networkBySample(iSampleA, iSampleB, i) = 0 And
                   networkBySample(iSampleA, iSampleC, i) = 0 And
                   networkBySample(iSampleB, iSampleC, i) = 1 Then
                    blnImpossibleRelationship = True
                End If

                'Populations A and B and C are embedded within the same edge.
                If networkBySample(iSampleA, iSampleB, i) = 1 And
                   networkBySample(iSampleA, iSampleC, i) = 1 And
                   networkBySample(iSampleB, iSampleC, i) = 1 Then
                    blnImpossibleRelationship = True
                End If

                If blnImpossibleRelationship = True Then
                    iDialogResult = MessageBox.Show("The input file seems to have a logically impossible set of relationships between populations." &
                            vbNewLine &
                            vbNewLine &
                            "Please check stream section " & i + 1 &
                              ", and all pairwise comparisons between samples " &
                              mSampleIDS(iSampleA) & ", " & mSampleIDS(iSampleB) & ", and " & mSampleIDS(iSampleC) & "." & vbNewLine & vbNewLine & "Do you want to continue?",
                             "STREAMTREE",
                             MessageBoxButtons.YesNo,
                             MessageBoxIcon.Information)
                    If iDialogResult = DialogResult.No Then
                        Return False
                    Else
                        ' After a Yes, the remaining sections for this triple are skipped and
                        ' checking moves to the next triple.
                        Exit For
                    End If
                End If
            Next
        Loop

        Return True
    End Function


    ''' <summary>
    ''' First fits section lengths by unconstrained least squares. If every fitted length is
    ''' strictly positive, that fit is returned. Otherwise it builds two non-negative candidates and
    ''' returns whichever has the smaller sum of squared residuals. One candidate is a simplex
    ''' search started from the clipped fit. The other comes from backward elimination, which
    ''' repeatedly drops the most negative section, and is then refined by the simplex.
    ''' </summary>
    Public Function EstimateBranchLengths() As Double()
        Dim arrBest() As Double
        Dim arrBackwardsSelection() As Integer
        Dim i, j As Integer
        Dim mmNBranches As Integer

        Dim I0, I1, I2, I3, I4 As Double
        Dim Y(,) As Double
        Dim lowestBranchLength As Double
        Dim iLowest As Integer

        'Do standard backwards variable selection
        mmNBranches = Me.mNBranches
        ' Y starts as a Double copy of the full indicator matrix. Sections are on its second index
        ' so that ReDim Preserve can later shrink that dimension.
        ReDim Y(0 To NComparisons - 1, 0 To Me.NBranches - 1)

        ' Maps each remaining column of Y back to its original section number, starting as the
        ' identity 0, 1, 2, and so on.
        ReDim arrBackwardsSelection(0 To Me.mNBranches - 1)

        For i = 0 To mNBranches - 1
            arrBackwardsSelection(i) = i
        Next
        For i = 0 To NComparisons - 1
            For j = 0 To Me.mNBranches - 1
                Y(i, j) = Me.mNetworkArray(i, j)
            Next
        Next
        arrBest = EstimateBranchLengths_LinearAlgebra(Y)
        I0 = SumSquares_NetworkDistance(NComparisons, mNBranches, Y, Me.mDObs, arrBest, True)

        '======================================================
        'Kluge to keep the same line of code as before.
        'Will now call the same procedure twice, except that the 2nd call allows negative branch length parameters.

        lowestBranchLength = 9999
        ' 9999 serves as the starting minimum, so fitted lengths are assumed to be below it.
        ' iLowest ends as the index of the lowest fitted length.
        iLowest = -1
        For j = 0 To mmNBranches - 1
            If arrBest(j) < lowestBranchLength Then
                lowestBranchLength = arrBest(j)
                iLowest = j
            End If
            ' While searching for the minimum, negative lengths in arrBest are set to 0, so
            ' arrBest becomes a non-negative start for the simplex.
            If arrBest(j) < 0 Then
                arrBest(j) = 0
            End If
        Next


        ' Only a strictly positive minimum returns here. A minimum of exactly 0 still goes on to
        ' both refinement paths.
        If lowestBranchLength > 0 Then
            EstimateBranchLengths = arrBest
            Exit Function
        Else
            I1 = SumSquares_NetworkDistance(NComparisons,
                                        mNBranches,
                                        Y,
                                        Me.mDObs,
                                        arrBest,
                                        False)
        End If
        '======================================================

        Dim arrBest2() As Double
        Dim arrBest3() As Double
        Dim arrReduced() As Double
        ' Candidate one: the simplex started from the clipped least-squares fit. I2 scores it
        ' against the full network before any column is removed.
        arrBest2 = EstimateBranchLengths_DownhillSimplex(arrBest)

        I2 = SumSquares_NetworkDistance(NComparisons,
                                        NBranches,
                                        Y,
                                        Me.mDObs,
                                        arrBest2,
                                        False)

        ' Each pass removes column iLowest from Y and its original section number from
        ' arrBackwardsSelection by shifting the later entries left. It then refits on the
        ' remaining columns. For example, with 5 sections and section 2 dropped, the map becomes
        ' [0, 1, 3, 4].
        Do
            'roll the network chain up.
            For j = iLowest To mmNBranches - 2
                arrBackwardsSelection(j) = arrBackwardsSelection(j + 1)
            Next


            For i = 0 To NComparisons - 1
                For j = iLowest To mmNBranches - 2
                    Y(i, j) = Y(i, j + 1)
                Next
            Next
            mmNBranches = mmNBranches - 1
            ' ReDim Preserve can only resize the last dimension of a multidimensional array, which
            ' is why sections are Y's second index. The shifted-out last column is discarded here.
            ReDim Preserve arrBackwardsSelection(0 To mmNBranches - 1)
            ReDim Preserve Y(0 To NComparisons - 1, 0 To mmNBranches - 1)
            ' Refits on the remaining columns. The loop repeats while the new fit still has a
            ' negative length, and iLowest now indexes the reduced columns.
            arrReduced = EstimateBranchLengths_LinearAlgebra(Y)

            lowestBranchLength = 9999
            iLowest = -1
            For j = 0 To mmNBranches - 1
                If arrReduced(j) < lowestBranchLength Then
                    lowestBranchLength = arrReduced(j)
                    iLowest = j
                End If
            Next

        Loop While lowestBranchLength < 0

        'Roll the network chain back down and fill the branches not used in this run with zeros.
        ReDim arrBest3(0 To Me.mNBranches - 1)
        ' Reduced column j goes back to section arrBackwardsSelection(j). For example, with map
        ' [0, 1, 3, 4], reduced column 2 fills section 3.
        For j = 0 To mmNBranches - 1
            arrBest3(arrBackwardsSelection(j)) = arrReduced(j)
        Next

        ' This call uses the Integer overload, which scores against the full stored network and
        ' penalises any negative length.
        I3 = SumSquares_NetworkDistance(Me.NComparisons,
                                        NBranches,
                                        Me.mNetworkArray,
                                        Me.mDObs,
                                         arrBest3)

        Dim arrBest4() As Double
        arrBest4 = EstimateBranchLengths_DownhillSimplex(arrBest3)
        I4 = SumSquares_NetworkDistance(Me.NComparisons,
                                        NBranches,
                                        Me.mNetworkArray,
                                        Me.mDObs,
                                        arrBest4)

        ' Candidate two, the elimination fit refined by the simplex, is chosen when its sum of
        ' squares is no larger than candidate one's. A tie therefore returns arrBest4.
        If I2 < I4 Then
            Return arrBest2
        Else
            Return arrBest4
        End If
    End Function

    ''' <summary>
    ''' Ordinary least squares through the normal equations: lengths = (X'X)^-1 X'd, where d is
    ''' mDObs. X'X has to be invertible, which needs at least as many comparisons as columns of X.
    ''' The result can contain negative lengths.
    ''' </summary>
    Public Function EstimateBranchLengths_LinearAlgebra(ByVal X(,) As Double) As Double()
        Dim XPrime(,) As Double
        Dim RHS(,) As Double

        'PURPOSE: Find the estimate of the migration rates using linear algebraic formulae.
        XPrime = TransposeMatrix(X)
        RHS = MatrixProduct(XPrime, X)
        RHS = MatrixInverse_GaussJordan(RHS)
        RHS = MatrixProduct(RHS, XPrime)
        Return MatrixProduct(RHS, Me.mDObs)
    End Function
    ''' <summary>
    ''' Coefficient of determination of the fitted path sums against mDObs, computed as 1 - SSR/SST.
    ''' For example, SSR 2 and SST 8 give 0.75.
    ''' </summary>
    Public Function RSquared(ByRef BranchLengths() As Double) As Double

        Dim dblNetworkDistanceFitted() As Double
        Dim i As Integer
        Dim Rsqr As Double
        Dim mean_y As Double
        Dim SSR, SST As Double

        dblNetworkDistanceFitted = Me.GeneticDistancesFitted(BranchLengths)

        mean_y = 0
        For i = 0 To Me.NComparisons - 1
            mean_y = mean_y + mDObs(i)
        Next
        mean_y = mean_y / Me.NComparisons

        SSR = 0
        SST = 0
        For i = 0 To Me.NComparisons - 1
            SSR = SSR + (dblNetworkDistanceFitted(i) - mDObs(i)) ^ 2
            SST = SST + (mDObs(i) - mean_y) ^ 2
        Next

        ' A fit worse than the mean gives a fixed -1 instead of a negative R squared. When all
        ' observed distances are equal, SST is 0; then SSR > 0 gives -1, and SSR = 0 gives 0/0,
        ' which is NaN.
        If SSR > SST Then
            Rsqr = -1
        Else
            Rsqr = 1 - SSR / SST
        End If

        Return Rsqr

    End Function

    ''' <summary>
    ''' Sum of squared residuals for a length vector, where a comparison's fitted distance is the
    ''' sum of the lengths of its sections marked 1. Any negative length returns 999999 at once,
    ''' which acts as a barrier keeping the simplex in the non-negative region.
    ''' </summary>
    Public Function SumSquares_NetworkDistance(ByVal NComparisons As Integer,
                                               ByVal NBranches As Integer,
                                               ByVal NetworkMatrix(,) As Integer,
                                               ByVal d() As Double,
                                               ByVal branchlengths() As Double) As Double
        Dim iNetwork, iSection As Integer
        Dim I1 As Double
        Dim SumSqr As Double
        Dim j As Integer

        For iSection = 0 To NBranches - 1
            If branchlengths(iSection) < 0 Then Return 999999
        Next


        SumSqr = 0
        For iNetwork = 0 To NComparisons - 1
            I1 = 0
            For j = 0 To NBranches - 1
                If NetworkMatrix(iNetwork, j) = 1 Then
                    I1 = I1 + branchlengths(j)
                End If
            Next
            ' For example, with observed distance 0.3 and sections of length 0.1 and 0.15 on the
            ' path, the fitted value is 0.25 and the residual adds 0.0025.
            SumSqr = SumSqr + (d(iNetwork) - I1) ^ 2
        Next
        Return SumSqr
    End Function
    ''' <summary>
    ''' Same residual sum over a Double design matrix with an explicit column count, so it also
    ''' works on the shrinking Y. A column counts when its entry is non-zero rather than equal to 1.
    ''' </summary>
    Public Function SumSquares_NetworkDistance(ByVal mmNComparisons As Integer,
                                               ByVal mmNBranches As Integer,
                                               ByVal X(,) As Double,
                                               ByVal d() As Double,
                                               ByVal branchlengths() As Double,
                                               Optional ByVal blnAcceptNegative As Boolean = False) As Double
        Dim iNetwork, iSection As Integer
        Dim I1 As Double
        Dim SumSqr As Double
        Dim j As Integer

        For iSection = 0 To mmNBranches - 1
            If branchlengths(iSection) < 0 Then
                If blnAcceptNegative = True Then
                    ' With blnAcceptNegative set, the check stops at the first negative value and
                    ' negative lengths are summed normally.
                    Exit For
                Else
                    Return 999999
                End If
            End If

        Next


        SumSqr = 0
        For iNetwork = 0 To mmNComparisons - 1
            I1 = 0
            For j = 0 To mmNBranches - 1
                If X(iNetwork, j) <> 0 Then
                    I1 = I1 + branchlengths(j)
                End If
            Next
            SumSqr = SumSqr + (d(iNetwork) - I1) ^ 2
        Next
        Return SumSqr
    End Function
    ''' <summary>
    ''' Path sum of the given lengths for each comparison, in the shared pair order; this is the
    ''' prediction used by RSquared.
    ''' </summary>
    Public Function GeneticDistancesFitted(ByRef BranchLengths() As Double) As Double()
        Dim i, j As Integer
        Dim dblFitted(0 To NComparisons - 1) As Double

        For i = 0 To NComparisons - 1
            For j = 0 To mNBranches - 1
                If Me.mNetworkArray(i, j) = 1 Then
                    dblFitted(i) = dblFitted(i) + BranchLengths(j)
                End If
            Next
        Next


        Return dblFitted
    End Function
    ''' <summary>
    ''' Nelder-Mead downhill simplex over the section lengths, minimising the Integer overload of
    ''' SumSquares_NetworkDistance. The simplex has NBranches + 1 vertices held as rows of p, with
    ''' their scores in y. It stops when the best and worst scores agree to a relative 1e-6 or when
    ''' the evaluation budget runs out. With no start vector, a random one is built.
    ''' </summary>
    Function EstimateBranchLengths_DownhillSimplex(Optional ByRef BranchStart() As Double = Nothing) As Double()
        Dim iStreamSection As Integer
        Dim tol As Double = 0.000001
        Dim i, ii, jj, j, ihi, ndim, ilo, inhi, mpts As Integer
        Dim BestX() As Double
        Dim NMax As Integer = 10000
        Dim nfunk As Integer
        ReDim BestX(0 To NBranches - 1)
        Dim p(,) As Double
        Dim psum() As Double
        Dim rtol As Double
        Dim y() As Double
        Dim ptry() As Double
        Dim ytry As Double
        Dim sumSqr As Double


        ' The random start scales RandomDouble by 1/NBranches, so each length is small relative to
        ' the section count.
        If BranchStart Is Nothing = True Then
            ReDim BranchStart(0 To NBranches - 1)

            For iStreamSection = 0 To NBranches - 1
                BranchStart(iStreamSection) = RandomNumbers.RandomDouble / NBranches
            Next
        End If

        ' Row 0 is the start point and row 1 is the origin. Even rows get RandomDouble/NBranches
        ' and odd rows half that, which spreads the vertices.
        ReDim p(0 To NBranches, 0 To NBranches - 1)

        For j = 0 To NBranches - 1
            p(0, j) = BranchStart(j)
        Next
        For j = 0 To NBranches - 1
            p(1, j) = 0
        Next
        For i = 2 To NBranches
            For j = 0 To NBranches - 1
                If i / 2 = Int(i / 2) Then
                    p(i, j) = RandomNumbers.RandomDouble / NBranches
                End If
                If i / 2 <> Int(i / 2) Then
                    p(i, j) = 0.5 * RandomNumbers.RandomDouble / NBranches
                End If
            Next
        Next

        ndim = NBranches
        mpts = ndim + 1
        ReDim y(0 To mpts - 1)
        ReDim ptry(0 To ndim - 1)

        ' Scores every vertex. Any vertex with a negative coordinate scores the 999999 penalty.
        For i = 0 To mpts - 1
            For j = 0 To ndim - 1
                ptry(j) = p(i, j)
            Next
            y(i) = SumSquares_NetworkDistance(Me.NComparisons,
                                               mNBranches,
                                               Me.mNetworkArray,
                                               Me.mDObs,
                                               ptry)
        Next

        ' psum holds the coordinate-wise sum over all vertices; Amotry_StreamTrees keeps it up to
        ' date incrementally.
        psum = NumericalRecipes.GET_PSUM(p, ndim, mpts)
        nfunk = 0
        Do
            ilo = 0
            ' Seeds the worst (ihi) and second-worst (inhi) from y(1) and y(2), so NBranches must
            ' be at least 2 for y(2) to exist.
            If y(1) > y(2) Then
                ihi = 1
                inhi = 0
            Else
                ihi = 0
                inhi = 1
            End If
            For i = 0 To mpts - 1
                If y(i) <= y(ilo) Then ilo = i
                If y(i) > y(ihi) Then
                    inhi = ihi
                    ihi = i
                ElseIf y(i) > y(inhi) And i <> ihi Then
                    inhi = i
                End If
            Next

            ' Relative spread between worst and best scores. For example, y values of 1.0 and
            ' 0.9999995 give about 5e-7, which is below tol and ends the search.
            rtol = 2 * Math.Abs(y(ihi) - y(ilo)) / (Math.Abs(y(ihi)) + Math.Abs(y(ilo) + 1E-10))
            If rtol < tol Then
                SwapDoubles(y(0), y(ilo))
                For j = 0 To ndim - 1
                    BestX(j) = p(ilo, j)
                Next
                Return BestX
            End If

            ' Returns the best vertex found once more than NMax (10000) evaluations have been
            ' counted, even if it has not converged.
            If nfunk > NMax Then
                For j = 0 To ndim - 1
                    BestX(j) = p(ilo, j)
                Next
                Return BestX
            End If
            nfunk = nfunk + 2

            ' Reflects the worst vertex through the centroid of the others (factor -1). If the
            ' reflection improves on the worst, it replaces it.
            ytry = Amotry_StreamTrees(Me.NComparisons,
                                      Me.NBranches,
                                      Me.mDObs,
                                      Me.mNetworkArray,
                                      p, y, psum, ndim, ihi, -1)

            ' A reflection that beats the best vertex is followed by an expansion twice as far
            ' along the same line (factor 2).
            If ytry <= y(ilo) Then
                ytry = Amotry_StreamTrees(Me.NComparisons,
                                          Me.NBranches,
                                          Me.mDObs,
                                          Me.mNetworkArray,
                                          p, y, psum, ndim, ihi, 2)

            ElseIf ytry >= y(inhi) Then
                ' The worst score before the half-way contraction is saved, so it can be checked
                ' whether the contraction helped.
                sumSqr = y(ihi)
                ytry = Amotry_StreamTrees(Me.NComparisons,
                                          Me.NBranches,
                                          Me.mDObs,
                                          Me.mNetworkArray,
                                          p, y, psum, ndim, ihi, 0.5)

                ' If the contraction did not improve the worst score, every vertex except the best
                ' is moved half-way toward the best and rescored, and psum is then rebuilt from
                ' scratch.
                If ytry >= sumSqr Then
                    For ii = 0 To mpts - 1
                        If ii <> ilo Then
                            For jj = 0 To ndim - 1
                                psum(jj) = 0.5 * (p(ii, jj) + p(ilo, jj))
                                p(ii, jj) = psum(jj)
                            Next
                            y(ii) = SumSquares_NetworkDistance(Me.NComparisons,
                                                               Me.NBranches,
                                                               Me.mNetworkArray,
                                                               Me.mDObs,
                                                               psum)
                        End If
                    Next
                    nfunk = nfunk + ndim
                    psum = NumericalRecipes.GET_PSUM(p, ndim, mpts)
                End If
            Else
                ' Only the reflection was evaluated, so one of the two counted evaluations is
                ' given back.
                nfunk = nfunk - 1
            End If
        Loop
    End Function


    ''' <summary>
    ''' Tries one point on the line from the worst vertex through the centroid of the others, scaled
    ''' by fac. If the point scores better than the worst, it overwrites that vertex in p and y and
    ''' adjusts psum. The caller sees these changes because the arrays are shared.
    ''' </summary>
    Private Function Amotry_StreamTrees(ByRef NComparisons As Integer, ByRef NBranches As Integer,
                    ByRef d() As Double,
                    ByRef NetworkMatrix(,) As Integer,
                    ByRef p(,) As Double,
                    ByRef y() As Double,
                    ByRef psum() As Double,
                    ByRef ndim As Integer,
                    ByRef ihi As Integer, ByRef fac As Double) As Double

        Dim fac1, fac2, ytry As Double
        Dim ptry() As Double
        Dim j, ii As Integer

        ReDim ptry(0 To ndim)

        ' The coefficients give centroid*(1-fac) + worst*fac. With ndim 2 and fac -1: fac1 = 1,
        ' fac2 = 2, so ptry = psum - 2*worst. For vertices (0,0), (0,1) and worst (1,0), that is
        ' (1,1) - (2,0) = (-1,1).
        fac1 = (1 - fac) / ndim
        fac2 = fac1 - fac
        For j = 0 To ndim - 1
            ptry(j) = psum(j) * fac1 - p(ihi, j) * fac2
        Next
        For ii = 0 To ndim
            For j = 0 To ndim - 1
                ' A coordinate exactly equal to one of any vertex's coordinates is multiplied by a
                ' tiny random factor, so the trial point does not repeat an existing value
                ' exactly.
                If ptry(j) = p(ii, j) Then ptry(j) = ptry(j) * ((0.5 - RandomNumbers.RandomDouble()) * 0.00000001)
            Next
        Next

        ytry = SumSquares_NetworkDistance(NComparisons, NBranches, NetworkMatrix, d, ptry)

        If ytry < y(ihi) Then
            y(ihi) = ytry
            ' psum is adjusted using the old worst coordinate before p(ihi, j) is overwritten.
            ' Reversing these two steps would leave psum unchanged and out of step with p.
            For j = 0 To ndim - 1
                psum(j) = psum(j) + (ptry(j) - p(ihi, j))
                p(ihi, j) = ptry(j)
            Next
        End If
        Return ytry
    End Function
End Class
