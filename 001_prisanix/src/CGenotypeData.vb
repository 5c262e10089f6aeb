''' <summary>
''' Base for genotype datasets that keeps per-locus allele information. Subclasses fill the
''' protected fields; these properties only read them or derive values from them.
''' </summary>
Public MustInherit Class CGenotypeData

    Protected mID As String
    Protected mNLoci As Integer
    Protected mLocusIDs() As String
    Protected mLocusIDsPadded() As String
    Protected mNAlleles() As Integer
    Protected mMaxNAlleles As Integer
    Protected mAlleleIDs(,) As Integer

    Private mMaxL_AlleleIDs As Integer 'maximum length of allele IDs (in character number)

    Public ReadOnly Property NLoci() As Integer
        Get
           NLoci = mNLoci
        End Get
    End Property

    Public ReadOnly Property MaxL_AlleleIDs() As Integer
        Get
            ' Zero means not yet computed. The result is kept after the first read, so later
            ' changes to mAlleleIDs are not reflected. For example, allele IDs 7, 12 and 105 give
            ' 3.
            If mMaxL_AlleleIDs = 0 Then
                For i = 0 To mNLoci - 1
                    For j = 0 To mNAlleles(i) - 1
                        If CStr(mAlleleIDs(i, j)).Length > mMaxL_AlleleIDs Then mMaxL_AlleleIDs = CStr(mAlleleIDs(i, j)).Length
                    Next j
                Next i
            End If
            MaxL_AlleleIDs = mMaxL_AlleleIDs
        End Get
    End Property

    Public ReadOnly Property LocusIDs() As String()
        Get
            ' When no names were set, default names Locus1 to LocusN are made and kept. With zero
            ' loci the array stays Nothing.
            If mLocusIDs Is Nothing Then
                If mNLoci > 0 Then
                    ReDim mLocusIDs(mNLoci - 1)
                    For i = 0 To mNLoci - 1
                        mLocusIDs(i) = "Locus" & i + 1
                    Next i
                End If
            End If

            LocusIDs = mLocusIDs
        End Get
    End Property

    Public Property ID() As String
           'Properties used to get and set the ID of this genotypic dataset
        Get
            ID = mID
        End Get
        Set(ByVal Value As String)
            mID = Value
        End Set
    End Property

    Public Property AlleleIDs() As Integer(,)
           'Properties used to get and set alleleIDs
           'designed this way so that alleles can be renamed
        Get
            AlleleIDs = mAlleleIDs
        End Get
        Set(ByVal Value As Integer(,))
            mAlleleIDs = Value
        End Set
    End Property

    Public ReadOnly Property MaxNAlleles() As Integer
           'MaxNAlleles is the number of alleles at the most polymorphic locus
        Get
            MaxNAlleles = mMaxNAlleles
        End Get
    End Property

    Public ReadOnly Property NAlleles() As Integer()
           'NAlleles is the number of alleles per locus
        Get
            NAlleles = mNAlleles
        End Get
    End Property

    Public ReadOnly Property LocusIDsPadded() As String()
        Get
            Dim i As Integer, MaxNChar As Integer

            ' This reads the LocusIDs property, so default names are made when none were set.
            ' For example, Locus1 and Locus10 both become 7 characters wide.
            If mLocusIDsPadded Is Nothing Then
                ReDim mLocusIDsPadded(mNLoci - 1)

                'Find max number of characters
                For i = 0 To mNLoci - 1
                    If Len(LocusIDs(i)) > MaxNChar Then _
                        MaxNChar = Len(LocusIDs(i))
                Next i

                'Pad
                For i = 0 To mNLoci - 1
                    mLocusIDsPadded(i) = LocusIDs(i).PadRight(MaxNChar)
                Next i
            End If
            LocusIDsPadded = mLocusIDsPadded
        End Get
    End Property

End Class
