''' <summary>
''' Simulates multilocus diploid genotype data under a coalescent model, either with migration or
''' with isolation, and keeps the results for reading through properties. Each Simulate method sizes
''' its arrays from the history object and then handles every locus in turn. For each locus it
''' builds a new gene tree, mutates it by the named model, renumbers its tips into allele indices
''' and deals consecutive tips to individuals of each population in order. Allele counts are
''' gathered while dealing and turned into frequencies at the end, so the genotype, count and
''' frequency properties hold simulated data only after a Simulate call. The two Simulate methods
''' differ only in the tree builder and in where the gene count per sample comes from.
''' </summary>
Public Class CGenotypesCoalescent

    Private mID As String
    Private mNPops As Integer
    Private mNLoci As Integer
    Private mNIndsPerPop() As Integer
    Private mMaxNIndsPerPop As Integer
    Private mNAlleles() As Integer
    ''' <summary>
    ''' Genotype allele indices, indexed by population, individual, locus and gene copy 0 or 1.
    ''' </summary>
    Private mGenotypes(,,,) As Integer  'population, individual, locus, copy(1or2)
    ''' <summary>
    ''' Filled only for allele indices below each locus's NAlleles; other slots stay zero.
    ''' </summary>
    Private mAlleleFrequencies(,,) As Double  'population, locus, allele
    ''' <summary>
    ''' Counts per population, locus and allele index, taken over every gene copy in the sample,
    ''' including one left unpaired by an odd count.
    ''' </summary>
    Private mAlleleCounts(,,) As Integer
    Private mMaxNAlleles As Integer
    ''' <summary>
    ''' Gene copies per population and locus; the same value is repeated across loci and is the
    ''' denominator of each frequency.
    ''' </summary>
    Private mSampleSizes(,) As Integer

    Public ReadOnly Property ID() As String
        Get
            ID = mID
        End Get
    End Property

    ''' <summary>
    ''' Names are made fresh on each call from the population position, so three populations give
    ''' Pop1, Pop2 and Pop3.
    ''' </summary>
    Public Function PopIDs() As String()
            Dim i As Integer
            Dim NewStr(mNPops - 1) As String
            For i = 0 To mNPops - 1
                NewStr(i) = "Pop" & i + 1
            Next i
            PopIDs = NewStr
        End Function

    Public Function LocusNames() As String()
            Dim i As Integer
            Dim NewStr(mNLoci - 1) As String
            For i = 0 To mNLoci - 1
                NewStr(i) = "Locus" & i + 1
            Next i
            LocusNames = NewStr
        End Function

    Public ReadOnly Property NPops() As Integer
            Get
                NPops = mNPops
            End Get
        End Property

    Public ReadOnly Property NLoci() As Integer
            Get
                NLoci = mNLoci
            End Get
        End Property

    Public ReadOnly Property NAlleles() As Integer()
            Get
                NAlleles = mNAlleles
            End Get
        End Property

    Public ReadOnly Property MaxNAlleles() As Integer
            Get
                MaxNAlleles = mMaxNAlleles
            End Get
        End Property

    ''' <summary>
    ''' Builds a new table on each call in which allele index i at locus j is labelled i + 1; slots
    ''' past that locus's NAlleles stay zero. It is sized from mMaxNAlleles, so it describes real
    ''' alleles only after a simulation.
    ''' </summary>
    Public Function AlleleIDs() As Integer(,)
            'This function is used to get alleleIDs
            Dim AllID(mNLoci - 1, mMaxNAlleles - 1) As Integer
            Dim i As Integer, j As Integer

            For j = 0 To NLoci - 1
                For i = 0 To NAlleles(j) - 1
                    AllID(j, i) = i + 1
                Next i
            Next j

            AlleleIDs = AllID
        End Function

    Public ReadOnly Property Genotypes() As Integer(,,,)
            Get
                Genotypes = mGenotypes
            End Get
        End Property

    Public ReadOnly Property NIndsPerPop() As Integer()
            Get
                NIndsPerPop = mNIndsPerPop
            End Get
        End Property

    Public ReadOnly Property MaxNIndsPerPop() As Integer
            Get
                MaxNIndsPerPop = mMaxNIndsPerPop
            End Get
        End Property

    Public ReadOnly Property SampleSizes() As Integer(,)
            Get
                SampleSizes = mSampleSizes
            End Get
        End Property

    Public ReadOnly Property AlleleCounts() As Integer(,,)
            Get
                AlleleCounts = mAlleleCounts
            End Get
        End Property

    Public ReadOnly Property AlleleFrequencies() As Double(,,)
            Get
                AlleleFrequencies = mAlleleFrequencies
            End Get
        End Property

    Public Sub SimulateMigrationData(ByRef MigHist As CMigrationHistory)
            Dim GTr As CGeneTree, i As Integer, myj As Integer, myn As Integer, myk As Integer
            Dim myi As Integer, r As Integer

            'Set NPops and NLoci and see how many individuals
            mNPops = MigHist.NSamples
            mNLoci = MigHist.NLoci
            ReDim mNAlleles(mNLoci - 1)
            ' The allele dimension starts at 500 slots, so every allele index returned by a tree
            ' must be below 500 until the array is trimmed after all loci.
            ReDim mAlleleCounts(NPops - 1, mNLoci - 1, 499)
            ReDim mSampleSizes(NPops - 1, mNLoci - 1)
            ReDim mNIndsPerPop(mNPops - 1)

            For myk = 0 To mNPops - 1
                For myj = 0 To MigHist.NLoci - 1
                    mSampleSizes(myk, myj) = MigHist.NGenesPerSample(myk)
                Next myj
            Next myk

            For myk = 0 To mNPops - 1
                ' Int truncates, so 5 gene copies give 2 individuals.
                mNIndsPerPop(myk) = Int(MigHist.NGenesPerSample(myk) / 2)
                If mNIndsPerPop(myk) > mMaxNIndsPerPop Then mMaxNIndsPerPop = mNIndsPerPop(myk)
            Next myk
            ' Sized by the largest population, so smaller populations leave their trailing
            ' individual rows at zero.
            ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)

            'Iterate through all loci
            For r = 0 To mNLoci - 1
                'Simulate gene tree
                GTr = New CGeneTree
                ' A new tree per locus makes each locus an independent draw from the same history.
                GTr.NewCoalescentTree_Migration(MigHist)

                'Mutate tree
                If MigHist.MutationModel = "K_IAM" Then GTr.MutateK_IAM(MigHist.u, Nothing)
                ' A MutationModel matching none of the three names leaves the tree unmutated.
                If MigHist.MutationModel = "IAM" Then GTr.MutateIAM(MigHist.u)
                If MigHist.MutationModel = "SSM" Then GTr.MutateSSM(MigHist.u)

                'Renumber tips and determine NAlleles
                mNAlleles(r) = GTr.RenumberTreeTips
                ' This running maximum sizes the trimmed count array and the frequency array
                ' below.
                If mNAlleles(r) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(r)

                'Assign tips to individuals
                myn = 0
                ' Tips are consumed in order: sample 0 takes tips from 0 upward, two per
                ' individual, then sample 1 continues where it stopped, so tip order must follow
                ' sample order.
                For myk = 0 To mNPops - 1
                    For i = 0 To mNIndsPerPop(myk) - 1
                        myj = GTr.GeneticIDs(myn)
                        mGenotypes(myk, i, r, 0) = myj
                        mAlleleCounts(myk, r, myj) += 1
                        myn = myn + 1
                        myj = GTr.GeneticIDs(myn)
                        mGenotypes(myk, i, r, 1) = myj
                        mAlleleCounts(myk, r, myj) += 1
                        myn = myn + 1
                    Next i
                    ' A gene copy left over by an odd count is in no genotype but is counted, so the
                    ' next sample starts at its own tips.
                    If MigHist.NGenesPerSample(myk) Mod 2 = 1 Then
                        mAlleleCounts(myk, r, GTr.GeneticIDs(myn)) += 1
                        myn = myn + 1
                    End If
                Next myk
                GTr = Nothing
            Next r

            ' Only the last dimension shrinks, which ReDim Preserve allows; counts at indices
            ' below mMaxNAlleles are kept.
            ReDim Preserve mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
            'Allele frequencies
            ReDim mAlleleFrequencies(NPops - 1, mNLoci - 1, mMaxNAlleles - 1)
            For myk = 0 To NPops - 1
                For myi = 0 To mNLoci - 1
                    For myj = 0 To mNAlleles(myi) - 1
                        ' For example, 3 copies of an allele among 5 sampled genes give 0.6;
                        ' because the unpaired copy is counted and also included in the sample
                        ' size, the frequencies at a locus sum to 1.
                        mAlleleFrequencies(myk, myi, myj) = mAlleleCounts(myk, myi, myj) / mSampleSizes(myk, myi)
                    Next myj
                Next myi
            Next myk

        End Sub

    ''' <summary>
    ''' Follows the same steps as SimulateMigrationData, but trees come from
    ''' NewCoalescentTree_Isolation and gene counts per sample come from IsoHist.SampleSizes.
    ''' </summary>
    Public Sub SimulateIsolationData(ByRef IsoHist As CIsolationHistory)
            Dim GTr As CGeneTree, i As Integer, myj As Integer, myn As Integer, myk As Integer
            Dim myi As Integer, r As Integer

            'Set NPops and NLoci and see how many individuals
            mNPops = IsoHist.NSamples
            mNLoci = IsoHist.NLoci
            ReDim mNAlleles(mNLoci - 1)
            ' As in the migration case, allele indices must stay below 500 until the trim after
            ' the last locus.
            ReDim mAlleleCounts(NPops - 1, mNLoci - 1, 499)
            ReDim mSampleSizes(NPops - 1, mNLoci - 1)
            ReDim mNIndsPerPop(mNPops - 1)

            For myk = 0 To mNPops - 1
                mNIndsPerPop(myk) = Int(IsoHist.SampleSizes(myk) / 2)
                If mNIndsPerPop(myk) > mMaxNIndsPerPop Then mMaxNIndsPerPop = mNIndsPerPop(myk)
            Next myk

            For myk = 0 To mNPops - 1
                For myj = 0 To mNLoci - 1
                    mSampleSizes(myk, myj) = IsoHist.SampleSizes(myk)
                Next myj
            Next myk
            ' Must follow the loop above, since mMaxNIndsPerPop is only known once every sample
            ' has been sized.
            ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)

            'Iterate through all loci
            For r = 0 To mNLoci - 1
                'Simulate gene tree
                GTr = New CGeneTree
                GTr.NewCoalescentTree_Isolation(IsoHist)

                'Mutate tree
                If IsoHist.MutationModel = "K_IAM" Then GTr.MutateK_IAM(IsoHist.u, Nothing)
                If IsoHist.MutationModel = "IAM" Then GTr.MutateIAM(IsoHist.u)
                If IsoHist.MutationModel = "SSM" Then GTr.MutateSSM(IsoHist.u)

                'Renumber tips and determine NAlleles
                mNAlleles(r) = GTr.RenumberTreeTips
                If mNAlleles(r) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(r)

                'Assign tips to individuals
                myn = 0
                For myk = 0 To mNPops - 1
                    For i = 0 To mNIndsPerPop(myk) - 1
                        myj = GTr.GeneticIDs(myn)
                        mGenotypes(myk, i, r, 0) = myj
                        mAlleleCounts(myk, r, myj) += 1
                        myn = myn + 1
                        myj = GTr.GeneticIDs(myn)
                        mGenotypes(myk, i, r, 1) = myj
                        mAlleleCounts(myk, r, myj) += 1
                        myn = myn + 1
                    Next i
                    ' A gene copy left over by an odd count is in no genotype but is counted, so the
                    ' next sample starts at its own tips.
                    If IsoHist.SampleSizes(myk) Mod 2 = 1 Then
                        mAlleleCounts(myk, r, GTr.GeneticIDs(myn)) += 1
                        myn = myn + 1
                    End If
                Next myk
                GTr = Nothing
            Next r

            ' Trims the allele dimension to the largest allele count seen over all loci.
            ReDim Preserve mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
            'Allele frequencies
            ReDim mAlleleFrequencies(NPops - 1, mNLoci - 1, mMaxNAlleles - 1)
            For myk = 0 To NPops - 1
                For myi = 0 To mNLoci - 1
                    For myj = 0 To mNAlleles(myi) - 1
                        ' Sample size here is the full gene count, including any unpaired copy,
                        ' matching how counts were gathered.
                        mAlleleFrequencies(myk, myi, myj) = mAlleleCounts(myk, myi, myj) / mSampleSizes(myk, myi)
                    Next myj
                Next myi
            Next myk

        End Sub

End Class
