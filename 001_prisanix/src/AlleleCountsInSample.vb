''' <summary>
''' Holds per-locus allele counts for one sample and works out from them, when first read, the
''' number of alleles per locus, the sample size per locus, the largest allele number and the allele
''' frequencies. Counts come either from SampleAllelesFromBrokenStickFrequencies, which draws them
''' at random, or from a caller setting NLoci and AlleleCounts directly. The Boolean flags and
''' Nothing checks record which derived values are current. Sampling marks frequencies as stale so
''' the AlleleFrequencies getter rebuilds them, while the frequency setter marks them current.
''' </summary>
Public Class AlleleCountsInSample
    Public ID As String

    Public NLoci As Integer
    Public LocusIDs() As String

    Public AlleleCounts(,) As Integer
    Private mMaxNAlleles As Integer
    Private mAlleleFrequencies(,) As Double
    Private mAlleleIDs(,) As String
    Private mNAlleles() As Integer
    Private mSampleSizes() As Integer

    Protected mblnCalculatedGlobalAlleleCounts As Boolean
    Protected mblnCalculatedSampleSizes As Boolean
    Protected mblnCalculatedAlleleFrequencies As Boolean
    Protected mblnAlleleCountsPresent As Boolean

    'Generating functions
    Public Sub SampleAllelesFromBrokenStickFrequencies(ByVal Nl As Integer, ByVal N As Integer(), ByVal NaPerLocus As Integer())
        Dim a As Integer
        Dim ywork() As Double
        Dim i As Integer 'Loci
        Dim j As Integer 'Sampled allele
        NLoci = Nl
        mNAlleles = NaPerLocus
        mSampleSizes = N
        ' Reset before the scan so the maximum covers only these loci; zero is also what the
        ' MaxNAlleles getter treats as not yet found.
        mMaxNAlleles = 0
        For i = 0 To NLoci - 1
            If mNAlleles(i) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(i)
        Next i
        ReDim AlleleCounts(NLoci, mMaxNAlleles)
        For i = 0 To NLoci - 1
            ywork = BrokenStickNumbers(mNAlleles(i))
            For j = 0 To mSampleSizes(i) - 1
                a = RandomNumberDistribution(ywork)
                AlleleCounts(i, a) += 1
            Next j
        Next i
        ' Sample sizes are known from N, but frequencies must be rebuilt from the new counts on
        ' the next read.
        mblnCalculatedGlobalAlleleCounts = False
        mblnCalculatedSampleSizes = True
        mblnCalculatedAlleleFrequencies = False
        mblnAlleleCountsPresent = True
    End Sub

    Public ReadOnly Property AlleleCountsPresent() As Boolean
        Get
            Return mblnAlleleCountsPresent
        End Get
    End Property

    Public Property NAlleles() As Integer()
        Get
            ' Filled lazily by counting the nonzero entries of AlleleCounts.
            If mNAlleles Is Nothing Then Me.CountAlleles()
            Return mNAlleles
        End Get
        Set(ByVal Value As Integer())
            mNAlleles = Value
        End Set
    End Property

    Public Sub CalculateSampleSizes()
        Dim i As Integer
        Dim j As Integer
        ' ReDim gives a zeroed array, so the sums start at zero; every column of AlleleCounts is
        ' added, whatever NAlleles says.
        ReDim mSampleSizes(NLoci - 1)
        For i = 0 To NLoci - 1
            For j = 0 To AlleleCounts.GetUpperBound(1)
                mSampleSizes(i) += AlleleCounts(i, j)
            Next j
        Next i
    End Sub

    Public Property AlleleFrequencies() As Double(,)
        Get
            If Not mblnCalculatedAlleleFrequencies Then
                Me.CalculateAlleleFrequencies()
            End If
            Return mAlleleFrequencies
        End Get
        Set(ByVal Value As Double(,))
            mAlleleFrequencies = Value
            ' Marking them calculated keeps the getter from overwriting values supplied here.
            mblnCalculatedAlleleFrequencies = True
        End Set
    End Property

    Public Property AlleleIDs() As String(,)
        Get
            Return mAlleleIDs
        End Get
        Set(ByVal Value As String(,))
            mAlleleIDs = Value
        End Set
    End Property

    Public Property SampleSizes() As Integer()
        Get
            ' Summed from AlleleCounts per locus on first read if not set.
            If mSampleSizes Is Nothing Then CalculateSampleSizes()
            Return mSampleSizes
        End Get
        Set(ByVal Value As Integer())
            mSampleSizes = Value
        End Set
    End Property

    Public Sub CountAlleles()
        Dim i As Integer
        Dim j As Integer
        ' Counting needs AlleleCounts to be filled first.
        If AlleleCounts Is Nothing Then Err.Raise(9999)

        ReDim mNAlleles(NLoci - 1)
        For j = 0 To NLoci - 1
            For i = 0 To AlleleCounts.GetUpperBound(1)
                If AlleleCounts(j, i) > 0 Then mNAlleles(j) += 1
            Next i
            ' Nonzero counts must fill indices 0 to NAlleles-1 with no gaps. Counts {3, 2, 0}
            ' pass, but {3, 0, 2} give NAlleles 2 while index 2 is nonzero, which raises.
            For i = 0 To AlleleCounts.GetUpperBound(1)
                If AlleleCounts(j, i) > 0 And i > mNAlleles(j) - 1 Then Err.Raise(9999)
            Next i
        Next j
    End Sub

    Private Sub CalculateAlleleFrequencies()
        Dim i As Integer 'locus
        Dim j As Integer 'allele
        Dim f As Double 'freq
        Dim s As Double 'sum
        ' Reading MaxNAlleles here also fills mNAlleles through NAlleles, but only while the
        ' stored maximum is still zero.
        ReDim mAlleleFrequencies(NLoci - 1, MaxNAlleles - 1)
        For i = 0 To NLoci - 1
            s = 0
            For j = 0 To mNAlleles(i) - 1
                ' SampleSizes sums the row on first use. Counts {3, 2} with size 5 give 0.6 and
                ' 0.4.
                f = AlleleCounts(i, j) / SampleSizes(i)
                mAlleleFrequencies(i, j) = f
                s += f
            Next j
            ' Each locus must sum to between 0.9999 and 1.00001, which allows for rounding in the
            ' divisions.
            If s < 0.9999 Or s > 1.00001 Then
                Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & "Problem: Allele frequencies don't sum to 1.0.")
            End If
        Next
        mblnCalculatedAlleleFrequencies = True
    End Sub

    Public Property MaxNAlleles() As Integer
        Get
            ' Zero means not yet found, so it is derived from NAlleles.
            If mMaxNAlleles = 0 Then
                Dim j As Integer
                For j = 0 To NLoci - 1
                    If NAlleles(j) > mMaxNAlleles Then mMaxNAlleles = NAlleles(j)
                Next
            End If
            Return mMaxNAlleles
        End Get
        Set(ByVal Value As Integer)
            ' A set value is returned as it is, and the getter no longer checks it against
            ' NAlleles.
            mMaxNAlleles = Value
        End Set
    End Property

End Class
