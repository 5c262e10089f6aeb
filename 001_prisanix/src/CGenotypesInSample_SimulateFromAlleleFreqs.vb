''' <summary>
''' Builds a random diploid sample in which every allele at a locus is equally likely, and exposes
''' the result through read-only properties. Each simulation method resizes every array and fills
''' the identifiers. It then draws two allele indices per individual and locus into
''' Genotypes(individual, locus, copy), and divides per-allele copy counts by twice the number of
''' individuals. The two methods take their size arguments in different orders, and they differ in
''' whether alleles that were never drawn keep an index. The properties hand out the internal arrays
''' themselves, so writing into them changes this object's state.
''' </summary>
Public Class CGenotypesInSample_SimulateFromAlleleFreqs
    Private mNLoci, mNInds As Integer
    Private mLocusIDs() As String
    Private mIndIDs() As String
    Private mNAlleles() As Integer
    Private mAlleleIDs(,) As String
    Private mAlleleFrequencies(,) As Double
    Private mAlleleCounts(,) As Integer
    Private mGenotypes(,,) As Integer
    Private mMaxNAlleles As Integer
    Private mSampleSizes() As Integer


    Public Sub New()

    End Sub

    Public ReadOnly Property NLoci() As Integer
        Get
            Return mNLoci
        End Get
    End Property


    Public ReadOnly Property LocusIDs() As String()
        Get
            Return mLocusIDs
        End Get
    End Property

    Public ReadOnly Property Genotypes() As Integer(,,)
        Get
            Return mGenotypes
        End Get
    End Property

    Public ReadOnly Property AlleleCounts() As Integer(,)
        Get
            Return mAlleleCounts
        End Get
    End Property

    Public ReadOnly Property SampleSizes() As Integer()
        Get
            Return mSampleSizes
        End Get
    End Property

    Public ReadOnly Property AlleleFrequencies() As Double(,)
        Get
            Return mAlleleFrequencies
        End Get
    End Property

    Public ReadOnly Property IndIDs() As String()
        Get
            Return mIndIDs
        End Get
    End Property

    Public ReadOnly Property AlleleIDs() As String(,)
        Get
            Return mAlleleIDs
        End Get
    End Property

    Public ReadOnly Property MaxNAlleles() As Integer
        Get
            Return mMaxNAlleles
        End Get
    End Property

    Public ReadOnly Property NAlleles() As Integer()
        Get
            Return mNAlleles
        End Get
    End Property


    Public Sub SimulateGenotypes_EquiFrequentAlleles(ByVal mmNInds As Integer, ByVal mmNLoci As Integer, ByVal mmNa As Integer)
        Dim i, j, k, a, b, index As Integer
        ' ReDim without Preserve discards any earlier simulation; the last dimension of size 2
        ' holds the two allele copies.
        ReDim mGenotypes(mmNInds - 1, mmNLoci - 1, 1)
        ReDim mAlleleFrequencies(mmNLoci - 1, mmNa - 1)
        ReDim mAlleleCounts(mmNLoci - 1, mmNa - 1)
        ReDim mSampleSizes(mmNLoci - 1)
        ReDim mIndIDs(mmNInds - 1)
        ReDim mLocusIDs(mmNLoci - 1)
        ReDim mNAlleles(mmNLoci - 1)
        ReDim mAlleleIDs(mmNLoci - 1, mmNa - 1)
        For i = 0 To mmNInds - 1
            mIndIDs(i) = "Ind" & CStr(i + 1)
        Next i
        For j = 0 To mmNLoci - 1
            mLocusIDs(j) = "Locus" & CStr(j + 1)
        Next j
        For j = 0 To mmNLoci - 1
            ' Assigning through the NAlleles property writes into mNAlleles. Every locus keeps all
            ' mmNa alleles, so an allele that is never drawn has a zero count and frequency.
            Me.NAlleles(j) = mmNa
        Next j
        mMaxNAlleles = mmNa
        For j = 0 To mmNLoci - 1
            For k = 0 To mmNa - 1
                mAlleleIDs(j, k) = "A" & CStr(k + 1)
            Next k
        Next j
        For j = 0 To mmNLoci - 1
            mSampleSizes(j) = 2 * mmNInds
        Next j
        For i = 0 To mmNInds - 1
            For j = 0 To mmNLoci - 1
                ' The two copies are drawn separately, and each drawn value indexes mAlleleCounts
                ' directly.
                a = RandomInteger(0, mmNa - 1)
                b = RandomInteger(0, mmNa - 1)
                mGenotypes(i, j, 0) = a
                mGenotypes(i, j, 1) = b
                mAlleleCounts(j, a) += 1
                mAlleleCounts(j, b) += 1
            Next j
        Next i
        For j = 0 To mmNLoci - 1
            For index = 0 To mmNa - 1
                ' With 10 individuals and allele 2 drawn 5 times at a locus, the frequency is 5 /
                ' 20 = 0.25.
                mAlleleFrequencies(j, index) = mAlleleCounts(j, index) / (2 * mmNInds)
            Next index
        Next j
        ' The sizes are stored only after every array is filled, whereas SimulateGenotypes needs
        ' them first because its ReDims read them.
        Me.mNLoci = mmNLoci
        Me.mNInds = mmNInds
    End Sub

    ''' <summary>
    ''' The argument order is loci, individuals, alleles, while
    ''' SimulateGenotypes_EquiFrequentAlleles takes individuals first.
    ''' </summary>
    Public Sub SimulateGenotypes(ByVal mmNLoci As Integer, ByVal mmNInds As Integer, ByVal mmNAlleles As Integer)
        Me.mNLoci = mmNLoci
        Me.mNInds = mmNInds
        Me.mMaxNAlleles = 0
        Dim i, j, k, a, b As Integer
        Dim index As Integer
        Dim UsedAllele() As Boolean
        Dim NewAlleles() As Integer
        ' RandomNumberDistribution gets the uniform weights, and its result indexes UsedAllele and
        ' NewAlleles, so it must lie in 0 to mmNAlleles - 1.
        Dim mmAlleleFrequencies(mmNAlleles - 1) As Double
        ReDim mGenotypes(mNInds - 1, mNLoci - 1, 1)
        ReDim mNAlleles(mNLoci - 1)
        ReDim mIndIDs(mNInds - 1)
        ReDim mLocusIDs(mNLoci - 1)
        For i = 0 To mNInds - 1
            IndIDs(i) = "Ind" & CStr(i + 1)
        Next i
        For j = 0 To mNLoci - 1
            LocusIDs(j) = "Locus" & CStr(j + 1)
        Next j
        For k = 0 To mmNAlleles - 1
            mmAlleleFrequencies(k) = 1 / mmNAlleles
        Next k
        For j = 0 To mNLoci - 1
            For i = 0 To mNInds - 1
                mGenotypes(i, j, 0) = RandomNumberDistribution(mmAlleleFrequencies)
                mGenotypes(i, j, 1) = RandomNumberDistribution(mmAlleleFrequencies)
            Next i
            ' These are recreated per locus. NewAlleles maps a drawn index to a compact index
            ' given in order of first appearance, and UsedAllele marks which drawn indices already
            ' have one.
            ReDim NewAlleles(mmNAlleles - 1)
            ReDim UsedAllele(mmNAlleles - 1)
            ' For draws (3,1) then (1,4), allele 3 becomes 0, 1 becomes 1 and 4 becomes 2. The
            ' genotypes become (0,1) and (1,2), NAlleles is 3, and no listed allele has a zero
            ' count.
            For i = 0 To mNInds - 1
                a = mGenotypes(i, j, 0)
                b = mGenotypes(i, j, 1)
                If UsedAllele(a) = False Then
                    UsedAllele(a) = True
                    mNAlleles(j) += 1
                    NewAlleles(a) = mNAlleles(j) - 1
                End If
                If UsedAllele(b) = False Then
                    UsedAllele(b) = True
                    mNAlleles(j) += 1
                    NewAlleles(b) = mNAlleles(j) - 1
                End If
                mGenotypes(i, j, 0) = NewAlleles(a)
                mGenotypes(i, j, 1) = NewAlleles(b)
            Next i
            If mNAlleles(j) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(j)
        Next j
        ' Arrays are sized by the largest allele number over all loci. At a locus with fewer
        ' alleles, the extra cells stay 0 and the extra IDs stay Nothing.
        ReDim mAlleleCounts(mNLoci - 1, mMaxNAlleles - 1)
        ReDim mAlleleFrequencies(mNLoci - 1, mMaxNAlleles - 1)
        ReDim mSampleSizes(mNLoci - 1)
        ReDim mAlleleIDs(mNLoci - 1, mMaxNAlleles - 1)
        For j = 0 To mNLoci - 1
            For i = 0 To mNInds - 1
                a = mGenotypes(i, j, 0)
                b = mGenotypes(i, j, 1)
                mAlleleCounts(j, a) += 1
                mAlleleCounts(j, b) += 1
            Next i
        Next j
        For j = 0 To mNLoci - 1
            mSampleSizes(j) = 2 * mNInds
            For index = 0 To mNAlleles(j) - 1
                mAlleleFrequencies(j, index) = mAlleleCounts(j, index) / (2 * mNInds)
                mAlleleIDs(j, index) = "A" & CStr(index + 1)
            Next index
        Next j

    End Sub

End Class
