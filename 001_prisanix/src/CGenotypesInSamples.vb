' Holds diploid multi-locus genotypes for several population samples, loaded from a GENEPOP file
' or produced by a coalescent simulation, and derives population-genetic summaries and text tables
' from them. The core store is mGenotypes, indexed by population, individual, locus and allele
' copy. Each entry is a 0-based allele index into the per-locus allele ID table, or -1 for a
' missing copy. Allele counts, frequencies and sample sizes are either copied from the loader or
' simulator or rebuilt by CalculateCountsFrequenciesSampleSizes. Heterozygosity, Nei-style
' distances, allele-sharing distances, Weir and Cockerham theta and a Hardy-Weinberg permutation
' test all read those arrays. Many properties compute on first read and cache in fields, where 0
' or Nothing means not yet computed; ReadGENEPOPFile resets several of these caches, while the
' simulation methods only reassign the data fields.
Imports VB = Microsoft.VisualBasic
Imports System.IO

Public Class CGenotypesInSamples


    Protected mTitle As String
    ''' <summary>
    ''' Filled from the GENEPOP reader's ID and exposed unchanged through the ID property.
    ''' </summary>
    Protected mID As String
    Protected mFileName As String '-- This will be the full path and filename (C:\temp\filename.ext)
    Protected mNPops As Integer     'Number of populations
    Protected mNLoci As Integer     'Number of Loci
    ''' <summary>
    ''' Counts allele copies rather than individuals, so a fully typed diploid individual adds 2.
    ''' DataMissing treats a value of 0 as no data for that population and locus.
    ''' </summary>
    Protected mSampleSizes(,) As Integer    'Number of alleles sampled in each population at each locus (NPops x NLoci)
    Protected mNIndsPerPop() As Integer     'Array containing the number of individuals in each population (length = NPops)
    Protected mNAlleles() As Integer        'Array containing the number of alleles (indexed by locus number)
    Protected mMaxNIndsPerPop As Integer ' Maximum number of individuals found in any population
    ''' <summary>
    ''' Number of individuals per (population, locus) with both copies present. It is Nothing until
    ''' the NGenotypesPopLocus property first fills it, and ThetaWC reads this field directly after
    ''' calling that property.
    ''' </summary>
    Private mNGenotypesPopLocus(,) As Integer
    ''' <summary>
    ''' A value of 0 means not yet computed; MaxNAlleles then scans mNAlleles and stores the largest
    ''' entry here.
    ''' </summary>
    Protected mMaxNAlleles As Integer
    Protected mDataMissing(,) As Boolean    '-- Indicates whether or not there is data for a particular population at a particular locus
    ''' <summary>
    ''' Populations with fewer than mMaxNIndsPerPop individuals leave the trailing individual slots
    ''' unused. Every loop bounds the individual index by mNIndsPerPop(pop), never by the array
    ''' size.
    ''' </summary>
    Protected mGenotypes(,,,) As Integer    'an array of genotypes: (NPops, NInds, NLoci, 2)
    ''' <summary>
    ''' Indexed (population, locus, allele index), with the third dimension sized to the largest
    ''' allele count over all loci. For loci with fewer alleles, the positions past NAlleles(locus)
    ''' stay 0.
    ''' </summary>
    Protected mAlleleFrequencies(,,) As Double
    Protected mAlleleCounts(,,) As Integer
    ''' <summary>
    ''' Built lazily by AlleleCountsGlobal as the sum of mAlleleCounts over populations.
    ''' </summary>
    Private mAlleleCountsGlobal(,) As Integer 'Allele counts summed over populations (NLoci x MaxNAlleles)
    Protected mPopIDs() As String
    Protected mLocusIDs() As String
    Protected mIndIDs(,) As String
    ''' <summary>
    ''' Indexed (locus, allele index) and holding the integer allele names. Genotypes store the
    ''' index, and every output routine maps it through this table.
    ''' </summary>
    Protected mAlleleIDs(,) As Integer
    ''' <summary>
    ''' These four lengths use 0 as the not-yet-computed marker, and ReadGENEPOPFile resets all four
    ''' to 0.
    ''' </summary>
    Private mMaxL_PopIDs As Integer '----- Length of longest pop ID
    Private mMaxL_LocusIDs As Integer '----- Length of longest locus ID
    Private mMaxL_IndIDs As Integer '----- Length of longest individual ID
    Private mMaxL_AlleleIDs As Integer '----- Length of longest allele ID
    Private mstrAlleleCountsToString As String '-----The allele counts outputed as a string
    Private mstrAlleleFreqsToString As String '-----The allele frequencies outputed as a string
    Private mstrGenotypesToString As String '-----The genotypes data table output as a string
    Protected mblnCalculatedSampleSizes As Boolean
    Protected mblnCalculatedAlleleFrequencies As Boolean
    Protected mblnCalculatedAlleleCountsGlobal As Boolean
    ''' <summary>
    ''' Cached expected heterozygosity per (population, locus); it is Nothing until Hexp is first
    ''' read.
    ''' </summary>
    Private mHexp(,) As Double

    Public ReadOnly Property FileName() As String
        Get
            FileName = mFileName
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored array itself, so a caller that writes into it changes this object's
    ''' frequencies.
    ''' </summary>
    Public ReadOnly Property AlleleFrequencies() As Double(,,)
        Get
            AlleleFrequencies = mAlleleFrequencies
        End Get
    End Property
    Public ReadOnly Property MaxNIndsPerPop() As Integer
        Get
            MaxNIndsPerPop = mMaxNIndsPerPop
        End Get
    End Property

    Public ReadOnly Property AlleleCounts() As Integer(,,)
        Get
            AlleleCounts = mAlleleCounts
        End Get
    End Property
    Public ReadOnly Property SampleSizes() As Integer(,)
        Get
            SampleSizes = mSampleSizes
        End Get
    End Property
    'Outputs the allele counts recorded in the genotype object as a string
    Public Function AlleleCountsToString() As String

        Dim strOut As New System.Text.StringBuilder
        Dim i, j, k As Integer
        Dim intMaxLength As Integer
        Dim strOutTmp, strAlleleCountsTable As String

        ' intMaxLength starts at 0 and grows to the longest population name, read through PopIDs
        ' so that default names count. Each row label is padded to this length plus 4 so the count
        ' columns line up under the allele header.
        For i = 0 To mNPops - 1
            If (Len(Me.PopIDs(i)) > intMaxLength) Then
                intMaxLength = Len(Me.PopIDs(i))
            End If
        Next

        For j = 0 To Me.NLoci - 1
            strOutTmp = ""
            strOutTmp += "Locus: " & mLocusIDs(j) & ControlChars.CrLf
            ' The header row starts with blanks as wide as a row label, followed by each allele ID
            ' right-aligned in 6 characters. For example, when the longest population name has 5
            ' characters, the header opens with 9 blanks.
            strOutTmp += (" ".PadRight(intMaxLength + 4))
            For i = 0 To NAlleles(j) - 1
                strOutTmp += (Me.AlleleIDs(j, i).ToString.PadLeft(6))
            Next

            strOutTmp += (ControlChars.CrLf)
            For i = 0 To mNPops - 1
                strOutTmp += (Me.PopIDs(i).PadRight(intMaxLength + 4))
                For k = 0 To NAlleles(j) - 1
                    ' Counts are also right-aligned in 6 characters, so each count sits under its
                    ' allele ID. An ID or count longer than 6 characters widens only its own cell
                    ' and shifts the rest of that row.
                    strOutTmp += (mAlleleCounts(i, j, k).ToString.PadLeft(6))
                Next k
                strOutTmp += (ControlChars.CrLf)
            Next i
            ' A blank line is added only between locus tables, so the text ends with the line
            ' break of the last population row.
            If j < Me.NLoci - 1 Then
                'just go to a new line
                strOutTmp += (ControlChars.CrLf)
            End If
            ' strAlleleCountsTable starts as Nothing; string concatenation in VB treats Nothing as
            ' an empty string, so the first += works.
            strAlleleCountsTable += strOutTmp
        Next j
        ' The finished table is also kept in a field. The StringBuilder only wraps the same text
        ' for the return value.
        mstrAlleleCountsToString = strAlleleCountsTable
        strOut.Append(strAlleleCountsTable)
        AlleleCountsToString = strOut.ToString
    End Function
    'Returns a boolean array (indexed by population and locus) with true if that population is missing data at a given locus
    Public ReadOnly Property DataMissing() As Boolean(,)
        Get
            ' The matrix is built once from mSampleSizes; a cell is True exactly when no allele
            ' copy was counted for that population and locus. Only ReadGENEPOPFile clears it, so
            ' later recounting through CalculateCountsFrequenciesSampleSizes does not change an
            ' array that has already been built.
            If mDataMissing Is Nothing Then
                mDataMissing = New Boolean(mNPops - 1, mNLoci - 1) {}
                For i As Integer = 0 To mNPops - 1
                    For j As Integer = 0 To mNLoci - 1
                        If mSampleSizes(i, j) > 0 Then
                            mDataMissing(i, j) = False
                        Else
                            mDataMissing(i, j) = True
                        End If
                    Next
                Next
            End If
            DataMissing = mDataMissing
        End Get
    End Property
    'This property can calculate the IDs for the individuals
    Public ReadOnly Property IndIDs()
        Get
            If mIndIDs Is Nothing Then
                ' The array is as wide as the largest population, so shorter populations keep
                ' Nothing in their unused trailing slots.
                mIndIDs = New String(NPops - 1, Me.MaxNIndsPerPop - 1) {}
                For i As Integer = 0 To Me.NPops - 1
                    For j As Integer = 0 To NIndsPerPop(i) - 1
                        ' The individual number comes first and the population number second, both
                        ' 1-based. For example, the third individual of the second population
                        ' becomes "Ind3_2".
                        mIndIDs(i, j) = "Ind" & CStr(j + 1) & "_" & CStr(i + 1)
                    Next j
                Next i
            End If
            IndIDs = mIndIDs
        End Get
    End Property
    Public ReadOnly Property MaxL_IndIDs() As Integer
        Get
            Dim i, j As Integer

            ' A zero length means not yet computed. IDs are read through IndIDs, so default IDs
            ' count too.
            If mMaxL_IndIDs = 0 Then
                For i = 0 To Me.mNPops - 1
                    For j = 0 To Me.mNIndsPerPop(i) - 1
                        ' Each call goes through the IndIDs getter, so the first call creates
                        ' default IDs if none were loaded before the lengths are measured.
                        If Me.IndIDs(i, j).Length() > Me.mMaxL_IndIDs Then
                            Me.mMaxL_IndIDs = IndIDs(i, j).Length()
                        End If
                    Next j
                Next i
            End If

            MaxL_IndIDs = mMaxL_IndIDs
        End Get
    End Property
    'Length of the longest population ID
    Public ReadOnly Property MaxL_PopIDs() As Integer
        Get
            Dim i As Integer
            ' The cache is shared with PopIDsMaxLength. If every population name were empty, the
            ' scan would run again on each read and still return 0.
            If mMaxL_PopIDs = 0 Then
                For i = 0 To mNPops - 1
                    If PopIDs(i).Length > mMaxL_PopIDs Then mMaxL_PopIDs = PopIDs(i).Length
                Next
            End If
            MaxL_PopIDs = mMaxL_PopIDs
        End Get
    End Property

    'Outputs the genotype data recorded in the genotype object as a string
    Public Function GenotypesToString() As String

        Dim strOut As New System.Text.StringBuilder
        Dim intAllele1, intAllele2 As Integer
        Dim i, j, k As Integer

        ' Stops with an error when no genotypes are loaded. IDs are read through IndIDs, so
        ' default IDs are used when none were loaded.
        If Me.Genotypes Is Nothing Then
            ' Err.Raise throws, so none of the formatting below runs without genotypes.
            Err.Raise(9999)
        End If

        ' Each population gets its name line and then one line per individual: the ID padded to
        ' the longest ID, a tab, and one "a/b" field per locus. The first allele is right-aligned
        ' in 3 characters and the second left-aligned in 3, so the slash stays in a fixed column;
        ' for example, allele IDs 7 and 112 print as "  7/112".
        For j = 0 To mNPops - 1
            strOut.Append(PopIDs(j) & ControlChars.CrLf)
            For i = 0 To mNIndsPerPop(j) - 1
                strOut.Append(IndIDs(j, i).PadRight(Me.MaxL_IndIDs()) & ControlChars.Tab)
                For k = 0 To mNLoci - 1
                    intAllele1 = mGenotypes(j, i, k, 0)
                    intAllele2 = mGenotypes(j, i, k, 1)
                    If intAllele1 = -1 Then 'missing data
                        strOut.Append("  ?")
                    Else
                        strOut.Append(Me.AlleleIDs(k, intAllele1).ToString.PadLeft(3))
                    End If
                    strOut.Append("/")
                    If intAllele2 = -1 Then 'missing data
                        strOut.Append("?  ")
                    Else
                        strOut.Append(Me.AlleleIDs(k, intAllele2).ToString.PadRight(3))
                    End If
                    If k < mNLoci - 1 Then
                        strOut.Append(ControlChars.Tab)
                    End If
                Next k
                ' The last individual gets no line break here; the two CrLf after the population
                ' end its line and leave one blank line before the next population name.
                If (i < Me.NIndsPerPop(j) - 1) Then
                    strOut.Append(ControlChars.CrLf) '-- Go to new line for each new individual
                End If
            Next i
            strOut.Append(ControlChars.CrLf & ControlChars.CrLf) '-- Blank line after each population
        Next j
        GenotypesToString = strOut.ToString
    End Function


    Public ReadOnly Property AlleleCountsGlobal() As Integer(,)
        Get

            ' Because Or is not short-circuit, both tests run. The array is rebuilt whenever the
            ' flag is False, and a fresh array is allocated each time so sums from earlier reads
            ' are not added again.
            If mAlleleCountsGlobal Is Nothing Or mblnCalculatedAlleleCountsGlobal = False Then
                ' The array is sized by MaxNAlleles, so loci with fewer alleles keep zeros at the
                ' higher indices. For example, counts of 3 and 5 for allele 0 of locus 0 in two
                ' populations give 8.
                mAlleleCountsGlobal = New Integer(NLoci - 1, MaxNAlleles - 1) {}
                For i As Integer = 0 To NPops - 1
                    For j As Integer = 0 To NLoci - 1
                        For k As Integer = 0 To NAlleles(j) - 1
                            mAlleleCountsGlobal(j, k) += mAlleleCounts(i, j, k)
                        Next k
                    Next j
                Next i
            End If

            AlleleCountsGlobal = mAlleleCountsGlobal
        End Get
    End Property
    ''' <summary>
    ''' The property has no declared type, so it returns Object.
    ''' </summary>
    Public ReadOnly Property LocusIDsMaxLength()
        Get
            Dim i As Integer
            ' The scan reads mLocusIDs directly rather than through LocusIDs, so it does not
            ' create default locus names and expects the field to already hold IDs.
            If mMaxL_LocusIDs = 0 Then
                For i = 0 To NLoci - 1
                    If mLocusIDs(i).Length > mMaxL_LocusIDs Then mMaxL_LocusIDs = mLocusIDs(i).Length
                Next
            End If
            ' The floor is applied on every read, after the cache check, so the column is never
            ' narrower than the word "Locus" used as a header. For example, IDs "L1" and "L22"
            ' give a width of 5.
            If mMaxL_LocusIDs < "Locus".Length Then mMaxL_LocusIDs = "Locus".Length
            LocusIDsMaxLength = mMaxL_LocusIDs
        End Get
    End Property
    Public ReadOnly Property MaxL_AlleleIDs()
        Get
            Dim i, j, intAlleleIDLength As Integer

            If mMaxL_AlleleIDs = 0 Then
                For i = 0 To NLoci - 1
                    For j = 0 To mNAlleles(i) - 1
                        ' Length is measured on the decimal text of each integer ID; for example,
                        ' 112 gives 3 and -5 gives 2. The scan reads mAlleleIDs directly, so
                        ' default IDs are not created here.
                        intAlleleIDLength = CStr(mAlleleIDs(i, j)).Length
                        If intAlleleIDLength > mMaxL_AlleleIDs Then mMaxL_AlleleIDs = intAlleleIDLength
                    Next
                Next i
            End If
            MaxL_AlleleIDs = mMaxL_AlleleIDs
        End Get
    End Property
    Public ReadOnly Property PopIDsMaxLength() As Integer
        Get
            Dim i As Integer
            ' This shares the cache with MaxL_PopIDs and reads through PopIDs, so default names
            ' count when no IDs were loaded.
            If mMaxL_PopIDs < 1 Then
                For i = 0 To mNPops - 1
                    If PopIDs(i).Length > mMaxL_PopIDs Then mMaxL_PopIDs = PopIDs(i).Length
                Next
            End If
            PopIDsMaxLength = mMaxL_PopIDs
        End Get
    End Property
    Public ReadOnly Property ID() As String
        Get
            ID = mID
        End Get
    End Property
    Public ReadOnly Property PopIDs() As String()
        Get
            Dim i As Integer
            ' Names are generated only when none were loaded: "Pop1", "Pop2" and so on, 1-based.
            ' They are stored so that later reads and the cached name lengths agree.
            If mPopIDs Is Nothing Then
                ReDim mPopIDs(NPops - 1)
                For i = 0 To NPops - 1
                    mPopIDs(i) = "Pop" & CStr(i + 1)
                Next
            End If
            PopIDs = mPopIDs
        End Get
    End Property
    Public ReadOnly Property LocusIDs() As String()
        Get
            Dim i As Integer
            ' When no locus names were loaded, "Locus1", "Locus2" and so on are generated and
            ' stored, the same way PopIDs does.
            If mLocusIDs Is Nothing Then
                ReDim mLocusIDs(NLoci - 1)
                For i = 0 To NLoci - 1
                    mLocusIDs(i) = "Locus" & CStr(i + 1)
                Next
            End If
            LocusIDs = mLocusIDs
        End Get
    End Property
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
    'Returns the allele names indexed by locus and allele index (by default allele index + 1)
    Public ReadOnly Property AlleleIDs() As Integer(,)
        Get
            Dim i, j As Integer
            If mAlleleIDs Is Nothing Then
                ' ReDim takes upper bounds, so this array gets MaxNAlleles + 1 columns per locus.
                ' Default IDs are the allele index plus 1, so a locus with 3 alleles gets IDs 1, 2
                ' and 3, and the extra columns stay 0.
                ReDim mAlleleIDs(NLoci - 1, MaxNAlleles)
                For i = 0 To NLoci - 1
                    For j = 0 To NAlleles(i) - 1
                        mAlleleIDs(i, j) = j + 1
                    Next j
                Next i
            End If
            AlleleIDs = mAlleleIDs
        End Get
    End Property
    Public ReadOnly Property MaxNAlleles() As Integer
        Get
            ' j serves as a running maximum that starts at 0; for example, NAlleles {4, 9, 2}
            ' stores 9. If every locus had 0 alleles, the value would stay 0 and be rescanned on
            ' each read.
            If mMaxNAlleles = 0 Then
                Dim i, j As Integer
                For i = 0 To NLoci - 1
                    If NAlleles(i) > j Then j = NAlleles(i)
                Next i
                mMaxNAlleles = j
            End If
            MaxNAlleles = mMaxNAlleles
        End Get
    End Property
    Public ReadOnly Property NAlleles() As Integer()
        Get
            NAlleles = mNAlleles
        End Get
    End Property
    Public ReadOnly Property NLoci() As Integer
        Get
            NLoci = mNLoci
        End Get
    End Property
    Public ReadOnly Property NPops() As Integer
        Get
            NPops = mNPops
        End Get
    End Property
    Public ReadOnly Property NGenotypesPopLocus() As Integer(,)
        Get
            Dim i, j, k, intAllele1, intAllele2 As Integer
            ' Computed once from mGenotypes and cached until another file is read.
            If mNGenotypesPopLocus Is Nothing Then
                ReDim mNGenotypesPopLocus(mNPops - 1, mNLoci - 1)
                For i = 0 To mNPops - 1
                    For j = 0 To mNIndsPerPop(i) - 1
                        For k = 0 To mNLoci - 1
                            intAllele1 = mGenotypes(i, j, k, 0)
                            intAllele2 = mGenotypes(i, j, k, 1)
                            ' An individual counts only when both copies are present, so one
                            ' missing copy excludes it. For example, 10 individuals with 2 partly
                            ' missing give 8; SampleSizesToString instead counts individuals with
                            ' either copy present.
                            If intAllele1 <> -1 AndAlso intAllele2 <> -1 Then
                                mNGenotypesPopLocus(i, k) += 1
                            End If
                        Next k
                    Next j
                Next i
            End If
            NGenotypesPopLocus = mNGenotypesPopLocus
        End Get
    End Property
    Public Function ReadGENEPOPFile(ByVal strpath As String) As Boolean
        'This method uses the methods in the CGENEPOPGenotypes class
        Dim objGenotypes As New CGENEPOPGenotypes

        ' When the reader fails, the method returns False before any field is touched, so this
        ' object keeps its previous data.
        If objGenotypes.ReadGENEPOPFile(strpath) = False Then
            'this method basically fills out a CGenotypesInSamples object, so an error reading the data from file means that the object must be thrown away
            ReadGENEPOPFile = False
            Exit Function
        End If

        ' Fields are replaced, and values cached earlier, such as Hexp, DataMissing,
        ' NGenotypesPopLocus and the ID lengths, are reset so they describe the new data.
        With Me
            .mHexp = Nothing
            .mDataMissing = Nothing
            .mNGenotypesPopLocus = Nothing
            .mMaxL_PopIDs = 0 : .mMaxL_LocusIDs = 0 : .mMaxL_IndIDs = 0 : .mMaxL_AlleleIDs = 0
            ' The arrays are assigned by reference from the reader object rather than copied
            ' element by element.
            .mID = objGenotypes.ID
            .mFileName = strpath
            .mNLoci = objGenotypes.NLoci    'Number of Loci
            .mLocusIDs = objGenotypes.LocusIDs
            .mNPops = objGenotypes.NPops  'Number of populations
            .mPopIDs = objGenotypes.PopIDs
            .mNAlleles = objGenotypes.NAlleles
            .mGenotypes = objGenotypes.Genotypes
            .mAlleleCounts = objGenotypes.AlleleCounts
            ' This stores the reader's own text rendering; GenotypesToString in this class builds
            ' its text from mGenotypes and does not read this field.
            .mstrGenotypesToString = objGenotypes.GenotypesToString()
            .mAlleleFrequencies = objGenotypes.AlleleFrequencies
            .mAlleleIDs = objGenotypes.AlleleIDs
            ' Taking MaxNAlleles from the reader means the MaxNAlleles property returns it without
            ' rescanning mNAlleles.
            .mMaxNAlleles = objGenotypes.MaxNAlleles
            .mIndIDs = objGenotypes.IndIDs
            .mMaxNIndsPerPop = objGenotypes.MaxNIndsPerPop
            .mNIndsPerPop = objGenotypes.NIndsPerPop
            .mSampleSizes = objGenotypes.SampleSizes
        End With
        ReadGENEPOPFile = True
    End Function


    Public Function WriteSTRUCTUREFile(ByVal strOutFile As String) As Boolean

        Dim i, j, k As Integer
        Dim strAllele As String
        Dim intAllele1, intAllele2 As Integer
        Dim strLine As String
        Dim strOut As New System.Text.StringBuilder

        ' Each individual becomes two rows with the same label: the first row holds the first copy
        ' at every locus and the second row the second copy. Each row carries the ID padded to the
        ' longest ID plus 2, then the 1-based population number padded to 4, then space-separated
        ' allele IDs right-aligned in 3 characters.
        For j = 0 To NPops - 1
            For k = 0 To NIndsPerPop(j) - 1
                'First row: first allele at each locus
                strLine = IndIDs(j, k)
                ' For example, with a longest ID of 6 characters, "Ind1_1" becomes "Ind1_1  ", and
                ' a row for allele ID 5 at one locus of population 1 reads "Ind1_1  1     5".
                strLine = strLine.PadRight(MaxL_IndIDs + 2)
                strOut.Append(strLine)
                strOut.Append((j + 1).ToString.PadRight(4))
                For i = 0 To NLoci - 1
                    intAllele1 = Genotypes(j, k, i, 0)
                    If intAllele1 = -1 Then
                        ' A missing copy is written as -9, padded to the same 3-character width as
                        ' allele IDs.
                        strAllele = " -9"
                    Else
                        strAllele = AlleleIDs(i, intAllele1).ToString.PadLeft(3)
                    End If
                    strOut.Append(strAllele)
                    If i < NLoci - 1 Then
                        strOut.Append(" ")
                    Else
                        strOut.AppendLine()
                    End If
                Next i

                'Second row: second allele at each locus
                strOut.Append(strLine)
                strOut.Append((j + 1).ToString.PadRight(4))
                For i = 0 To NLoci - 1
                    intAllele2 = Genotypes(j, k, i, 1)
                    If intAllele2 = -1 Then
                        strAllele = " -9"
                    Else
                        strAllele = AlleleIDs(i, intAllele2).ToString.PadLeft(3)
                    End If
                    strOut.Append(strAllele)
                    If i < NLoci - 1 Then
                        strOut.Append(" ")
                    Else
                        strOut.AppendLine()
                    End If
                Next i
            Next k
        Next j

        ' The method returns True after handing the text to Files_WriteToFile; no result from that
        ' call is checked here.
        FileProcedures.Files_WriteToFile(strOutFile, strOut.ToString)

        WriteSTRUCTUREFile = True
    End Function


    Public Function WriteGENEPOPFile() As Boolean
        ' Despite the name, no file path is taken: the log is cleared first and the finished text
        ' is written to the desktop log at the end.
        FileProcedures.ClearDesktopLog()

        Dim i, j, k As Integer
        Dim strLine As String
        Dim strOut As New System.Text.StringBuilder
        Dim strAllele1, strAllele2 As String
        Dim intAllele1, intAllele2 As Integer

        ' The text opens with a "TITLE = " line and then a single line holding every locus name,
        ' separated by commas.
        strOut.Append("TITLE = " & ControlChars.CrLf)
        For i = 0 To NLoci - 1
            strOut.Append(Me.LocusIDs(i))
            If i < NLoci - 1 Then
                strOut.Append(", ")
            Else
                strOut.AppendLine()
            End If
        Next i

        For j = 0 To NPops - 1
            strOut.Append("POP " & PopIDs(j) & ControlChars.CrLf)
            For k = 0 To NIndsPerPop(j) - 1
                ' The ", " adds 2 characters, so padding to MaxL_IndIDs + 2 gives every individual
                ' line the same start column for its genotypes.
                strLine = IndIDs(j, k) & ", "
                strLine = strLine.PadRight(MaxL_IndIDs + 2)
                strOut.Append(strLine)
                For i = 0 To NLoci - 1
                    intAllele1 = Genotypes(j, k, i, 0)
                    intAllele2 = Genotypes(j, k, i, 1)
                    If intAllele1 = -1 Then
                        ' A missing copy is written as "000"; when only one copy is missing, the
                        ' other copy is still written as its real ID.
                        strAllele1 = "000"
                    Else
                        strAllele1 = CStr(AlleleIDs(i, intAllele1))
                    End If
                    If intAllele2 = -1 Then
                        strAllele2 = "000"
                    Else
                        strAllele2 = CStr(AlleleIDs(i, intAllele2))
                    End If
                    'pad leading zeros
                    If strAllele1.Length = 1 Then strAllele1 = "00" & strAllele1
                    If strAllele1.Length = 2 Then strAllele1 = "0" & strAllele1
                    If strAllele2.Length = 1 Then strAllele2 = "00" & strAllele2
                    If strAllele2.Length = 2 Then strAllele2 = "0" & strAllele2
                    strOut.Append(strAllele1 & strAllele2)
                    If i < NLoci - 1 Then
                        strOut.Append(" ")
                    Else
                        strOut.AppendLine()
                    End If
                Next i
            Next k
        Next j

        FileProcedures.WriteToDesktopLog(strOut.ToString)

        WriteGENEPOPFile = True
    End Function

    'Simulates two isolated populations, then builds a three-population sample in which the
    'third sample is drawn at random from a bottlenecked subset of the second population
    Public Function SimulateEuropeBottleneck(ByVal Ne As Integer, ByVal t As Integer, ByVal u As Double, ByVal mmNLoci As Integer, ByVal NIndsperSample As Integer, ByVal NBottleneck As Integer) As CGenotypesInSamples
        Dim objEurope, objAfrica As CGenotypesInSamples
        Dim objIsoHist As New CIsolationHistory
        Dim intNIndsPerPop() As Integer
        Dim i, j, intRandomInd As Integer

        objAfrica = New CGenotypesInSamples
        With objIsoHist
            ' The fourth argument is 2 * NBottleneck + 2 * NIndsperSample; for example, 20 and 50
            ' give 140. The copying below reads individuals of the second population up to index
            ' NBottleneck + NIndsperSample - 1.
            .MakeIsoHist_PerfectBifurcatingTree(2, Ne, mmNLoci, 2 * NBottleneck + 2 * NIndsperSample, "SSM", u, New Integer() {t})
        End With
        objAfrica.SimulateCoalescentData_Isolation(objIsoHist)
        ' The simulated pair is written to the desktop log through WriteGENEPOPFile, and the
        ' message box then blocks until the user dismisses it.
        objAfrica.WriteGENEPOPFile()
        MsgBox("Africa data written to file.")

        objEurope = New CGenotypesInSamples
        ' Upper bounds give 3 samples, NIndsperSample individuals each, mmNLoci loci and 2 allele
        ' copies.
        objEurope.mGenotypes = New Integer(2, NIndsperSample - 1, mmNLoci - 1, 1) {}

        'first sample: taken directly from the first population
        For i = 0 To NIndsperSample - 1
            For j = 0 To mmNLoci - 1
                objEurope.mGenotypes(0, i, j, 0) = objAfrica.Genotypes(0, i, j, 0)
                objEurope.mGenotypes(0, i, j, 1) = objAfrica.Genotypes(0, i, j, 1)
            Next j
        Next i

        'second sample: second population, skipping the bottleneck individuals
        For i = 0 To NIndsperSample - 1
            For j = 0 To mmNLoci - 1
                ' The offset skips individuals 0 to NBottleneck - 1 of the second population,
                ' which form the pool used for the third sample. For example, with NBottleneck 20
                ' and NIndsperSample 50, this sample takes individuals 20 to 69.
                objEurope.mGenotypes(1, i, j, 0) = objAfrica.Genotypes(1, i + NBottleneck, j, 0)
                objEurope.mGenotypes(1, i, j, 1) = objAfrica.Genotypes(1, i + NBottleneck, j, 1)
            Next j
        Next i

        'third sample: alleles drawn at random from the bottleneck individuals
        For i = 0 To NIndsperSample - 1
            For j = 0 To mmNLoci - 1
                ' Each allele copy of the third sample draws its own source individual and its own
                ' copy index, so one output individual can combine copies from two different pool
                ' members. The allele indices are copied as they are, so they keep the source's
                ' allele numbering.
                intRandomInd = RandomNumbers.RandomInteger(0, NBottleneck - 1)
                objEurope.mGenotypes(2, i, j, 0) = objAfrica.Genotypes(1, intRandomInd, j, RandomNumbers.Random01())
                intRandomInd = RandomNumbers.RandomInteger(0, NBottleneck - 1)
                objEurope.mGenotypes(2, i, j, 1) = objAfrica.Genotypes(1, intRandomInd, j, RandomNumbers.Random01())
            Next j
        Next i

        intNIndsPerPop = New Integer() {NIndsperSample, NIndsperSample, NIndsperSample}
        ' Only sizes, allele counts per locus and locus names are set. Population IDs and allele
        ' IDs therefore fall back to defaults, and mAlleleCounts, mAlleleFrequencies and
        ' mSampleSizes stay Nothing until CalculateCountsFrequenciesSampleSizes is called on the
        ' returned object, which Hexp, Ds and the theta routines need.
        With objEurope
            .mNPops = 3
            .mNLoci = objAfrica.NLoci
            .mNAlleles = objAfrica.NAlleles
            .mLocusIDs = objAfrica.LocusIDs
            .mNIndsPerPop = intNIndsPerPop
            .mMaxNIndsPerPop = NIndsperSample
        End With
        Return objEurope
    End Function

    Public Function SimulateCoalescentData_Isolation(ByVal IsoHist As CIsolationHistory) As Boolean
        ' All simulation work is done by CGenotypesCoalescent; this method only copies its results
        ' into the fields.
        Dim objGenotypes As New CGenotypesCoalescent

        'call routine to simulate the numbers
        objGenotypes.SimulateIsolationData(IsoHist)

        'now transfer the stats to this object
        With Me
            .mNLoci = objGenotypes.NLoci
            .mLocusIDs = objGenotypes.LocusNames()
            .mNPops = objGenotypes.NPops
            .mPopIDs = objGenotypes.PopIDs()
            .mNAlleles = objGenotypes.NAlleles
            .mGenotypes = objGenotypes.Genotypes
            .mAlleleCounts = objGenotypes.AlleleCounts
            .mAlleleFrequencies = objGenotypes.AlleleFrequencies
            .mAlleleIDs = objGenotypes.AlleleIDs()
            .mMaxNAlleles = objGenotypes.MaxNAlleles
            .mMaxNIndsPerPop = objGenotypes.MaxNIndsPerPop
            .mNIndsPerPop = objGenotypes.NIndsPerPop
            .mSampleSizes = objGenotypes.SampleSizes

        End With

    End Function


    Public Function SimulateCoalescentData_Migration(ByVal MigHist As CMigrationHistory) As Boolean
        Dim objGenotypes As New CGenotypesCoalescent

        'call routine to simulate the numbers
        objGenotypes.SimulateMigrationData(MigHist)

        'now transfer the stats to this object
        With Me
            .mNLoci = objGenotypes.NLoci
            .mLocusIDs = objGenotypes.LocusNames()
            .mNPops = objGenotypes.NPops
            .mPopIDs = objGenotypes.PopIDs()
            .mNAlleles = objGenotypes.NAlleles
            .mGenotypes = objGenotypes.Genotypes
            .mAlleleCounts = objGenotypes.AlleleCounts
            .mAlleleFrequencies = objGenotypes.AlleleFrequencies
            .mAlleleIDs = objGenotypes.AlleleIDs()
            .mMaxNAlleles = objGenotypes.MaxNAlleles
            .mMaxNIndsPerPop = objGenotypes.MaxNIndsPerPop
            .mNIndsPerPop = objGenotypes.NIndsPerPop
            .mSampleSizes = objGenotypes.SampleSizes

        End With

    End Function
    'calculate heterozygosity for each pop for each locus
    Public ReadOnly Property Hexp() As Double(,)
        Get
            Dim i, j, k As Integer

            ' Computed once and cached. Reading a file clears mHexp; recounting the data does not.
            If mHexp Is Nothing Then
                ReDim mHexp(mNPops - 1, mNLoci - 1)
                For i = 0 To mNPops - 1
                    For j = 0 To mNLoci - 1
                        ' Hexp is 1 minus the sum of squared allele frequencies, scaled by n/(n-1)
                        ' where n is the number of allele copies. For example, frequencies 0.5 and
                        ' 0.5 with n = 10 give (1 - 0.5) * 10/9 = 0.5556. With n of 0 or 1 the
                        ' result is not a finite number.
                        mHexp(i, j) = 1.0#
                        For k = 0 To mNAlleles(j) - 1
                            mHexp(i, j) -= (mAlleleFrequencies(i, j, k) ^ 2)
                        Next
                        mHexp(i, j) = mHexp(i, j) * (mSampleSizes(i, j) / (mSampleSizes(i, j) - 1))
                    Next
                Next
            End If
            Hexp = mHexp
        End Get
    End Property
    'calculate averages over the loci for each pop
    Public Function HexpPopAvg() As Double()
        Dim i, j As Integer
        Dim dblHexpPopAvg() As Double
        Dim intDen As Integer
        ReDim dblHexpPopAvg(mNPops - 1)
        ' Only loci where the population has data enter the average. For example, Hexp values 0.6
        ' and 0.8 plus one locus with no data give 0.7. A population with no data at any locus
        ' divides 0 by 0 and gets NaN.
        For i = 0 To mNPops - 1
            intDen = 0
            For j = 0 To mNLoci - 1
                If mSampleSizes(i, j) > 0 Then
                    intDen += 1
                    dblHexpPopAvg(i) += Hexp(i, j)
                End If
            Next j
            dblHexpPopAvg(i) /= intDen
        Next i
        HexpPopAvg = dblHexpPopAvg
    End Function
    'calculate averages over the pops for each locus
    Public Function HexpLocusAvg() As Double()
        Dim i, j As Integer
        Dim dblHexpLocusAvg() As Double
        Dim intDen As Integer
        ReDim dblHexpLocusAvg(mNLoci - 1)
        ' This mirrors HexpPopAvg with the roles swapped: for each locus, only populations with
        ' data at that locus are averaged.
        For j = 0 To mNLoci - 1
            intDen = 0
            For i = 0 To mNPops - 1
                If mSampleSizes(i, j) > 0 Then
                    intDen += 1
                    dblHexpLocusAvg(j) += Hexp(i, j)
                End If
            Next i
            dblHexpLocusAvg(j) /= intDen
        Next j
        HexpLocusAvg = dblHexpLocusAvg
    End Function
    ''' <summary>
    ''' The function has no declared type, so it returns Object. Each line holds a population name
    ''' padded to the longest name, two spaces and the average to two decimals, and the last line
    ''' has no line break.
    ''' </summary>
    Public Function HexpPopAvgToString()
        Dim i As Integer
        Dim strOut As String
        Dim dblHexpPopAvg As Double()

        dblHexpPopAvg = HexpPopAvg()
        For i = 0 To mNPops - 1
            strOut += (Me.PopIDs(i).PadRight(PopIDsMaxLength) & Space(2) & Format(dblHexpPopAvg(i), "0.00"))
            If i < mNPops - 1 Then strOut += ControlChars.CrLf
        Next i
        HexpPopAvgToString = strOut
    End Function
    Public Function HexpToString() As String
        Dim strOut As New System.Text.StringBuilder
        Dim i, j As Integer
        Dim dblHexpGlobal, dblHexpLocusAvg(), dblHexpPopAvg() As Double

        ' All three averages are computed before formatting; each of them reads the cached Hexp
        ' matrix.
        dblHexpLocusAvg = HexpLocusAvg() 'mNLoci
        dblHexpPopAvg = HexpPopAvg()     'mNPops
        dblHexpGlobal = HexpGlobal()

        ' Calling PopIDsMaxLength here goes through PopIDs, which fills mPopIDs with default names
        ' when none were loaded; that is why the row loop below can read mPopIDs directly.
        strOut.Append(Space(Me.PopIDsMaxLength) & ControlChars.Tab)
        For i = 0 To mNLoci - 1
            strOut.Append(LocusIDs(i).PadRight(LocusIDsMaxLength) & ControlChars.Tab)
        Next i
        ' The average column appears only with more than one locus, and the locus-average row only
        ' with more than one population. The overall average line needs both.
        If mNLoci > 1 Then strOut.Append(ControlChars.Tab & "Avg ")
        strOut.AppendLine()
        strOut.AppendLine()

        For j = 0 To mNPops - 1
            strOut.Append(mPopIDs(j).PadRight(PopIDsMaxLength) & ControlChars.Tab)
            For i = 0 To mNLoci - 1
                strOut.Append((Format(Me.Hexp(j, i), "0.00")).PadRight(LocusIDsMaxLength) & ControlChars.Tab)
            Next i
            If Me.mNLoci > 1 Then strOut.Append(ControlChars.Tab & Format(dblHexpPopAvg(j), "0.00"))
            strOut.AppendLine()
        Next j

        If Me.mNPops > 1 Then
            strOut.AppendLine()
            strOut.Append("Avg".PadRight(PopIDsMaxLength) & ControlChars.Tab)
            For i = 0 To mNLoci - 1
                ' Locus averages use four decimals while the table cells above use two.
                strOut.Append((Format(dblHexpLocusAvg(i), "0.0000")).PadRight(LocusIDsMaxLength))
                If (i < mNLoci - 1) Then strOut.Append(ControlChars.Tab)
            Next i
            strOut.AppendLine()
        End If

        If Me.mNPops > 1 And mNLoci > 1 Then strOut.Append(ControlChars.CrLf & "Avg across all populations and loci: " & Format(dblHexpGlobal, "0.0000"))

        HexpToString = strOut.ToString
    End Function
    Public Function HexpGlobal() As Double
        Dim i, j As Integer
        Dim intDen As Integer

        ' Every (population, locus) cell with data is weighted equally; this is not an average of
        ' the population averages. For example, population A with 0.6 and 0.8 and population B
        ' with a single 0.4 give 1.8 / 3 = 0.6, whereas averaging the population means would give
        ' 0.55.
        For i = 0 To mNPops - 1
            For j = 0 To mNLoci - 1
                If mSampleSizes(i, j) > 0 Then
                    intDen += 1
                    HexpGlobal += Hexp(i, j)
                End If
            Next
        Next
        HexpGlobal /= intDen

    End Function
    Public Function D_AllelesShared_PopToPop(ByVal intMethod As Integer) As Double(,)
        'this parallels D_AllelesShared but averages within populations
        Dim dblD(,), dblTemp As Double
        Dim intSumDen As Integer
        Dim intPop1, intInd1, intPop2, intInd2, intLocus, intAllele11, intAllele12, intAllele21, intAllele22 As Integer
        ReDim dblD(NPops - 1, NPops - 1)
        ' Only pairs with intPop2 below intPop1 are computed, so the diagonal stays 0 and the
        ' upper triangle is filled by mirroring at the end.
        For intPop1 = 0 To Me.NPops - 1
            For intInd1 = 0 To Me.NIndsPerPop(intPop1) - 1
                For intPop2 = 0 To intPop1 - 1
                    For intInd2 = 0 To NIndsPerPop(intPop2) - 1
                        intSumDen = 0
                        dblTemp = 0.0#
                        For intLocus = 0 To Me.NLoci - 1
                            intAllele11 = Me.mGenotypes(intPop1, intInd1, intLocus, 0)
                            intAllele12 = Me.mGenotypes(intPop1, intInd1, intLocus, 1)
                            intAllele21 = Me.mGenotypes(intPop2, intInd2, intLocus, 0)
                            intAllele22 = Me.mGenotypes(intPop2, intInd2, intLocus, 1)
                            ' A locus counts for a pair of individuals only when all four copies
                            ' are present, and it adds one minus the value returned by
                            ' PopulationGenetics.PAllelesShared for the chosen method.
                            If intAllele11 <> -1 AndAlso intAllele12 <> -1 AndAlso intAllele21 <> -1 AndAlso intAllele22 <> -1 Then
                                intSumDen += 1
                                dblTemp += (1.0# - PopulationGenetics.PAllelesShared(intMethod, intAllele11, intAllele12, intAllele21, intAllele22))
                            End If
                        Next intLocus
                        ' Each pair of individuals is reduced to its own mean over usable loci
                        ' before it is added, so every pair weighs the same whatever its number of
                        ' typed loci. A pair with no usable locus divides 0 by 0, and the
                        ' resulting NaN carries into that population cell.
                        dblTemp /= intSumDen
                        dblD(intPop1, intPop2) += dblTemp
                    Next intInd2
                Next intPop2
            Next intInd1
        Next intPop1
        'average over pairs of individuals and fill in the other half of the matrix
        For intPop1 = 0 To Me.NPops - 1
            For intPop2 = 0 To intPop1 - 1
                ' The cell sum is divided by the number of individual pairs. For example,
                ' populations of 3 and 4 individuals give 12 pairs.
                dblD(intPop1, intPop2) = dblD(intPop1, intPop2) / (NIndsPerPop(intPop1) * NIndsPerPop(intPop2))
                dblD(intPop2, intPop1) = dblD(intPop1, intPop2)
            Next
        Next
        D_AllelesShared_PopToPop = dblD
    End Function
    ''' <summary>
    ''' This uses the same loops as D_AllelesShared_PopToPop without the "1 minus". For cells with
    ''' no NaN, each off-diagonal value equals 1 minus the distance cell, and the diagonal stays 0
    ''' in both.
    ''' </summary>
    Public Function PAllelesShared_PopToPop(ByVal intMethod As Integer) As Double(,)
        'this parallels D_AllelesShared but averages within populations
        Dim dblD(,), dblTemp As Double
        Dim intSumDen As Integer
        Dim intPop1, intInd1, intPop2, intInd2, intLocus, intAllele11, intAllele12, intAllele21, intAllele22 As Integer
        ReDim dblD(NPops - 1, NPops - 1)
        For intPop1 = 0 To Me.NPops - 1
            For intInd1 = 0 To Me.NIndsPerPop(intPop1) - 1
                For intPop2 = 0 To intPop1 - 1
                    For intInd2 = 0 To NIndsPerPop(intPop2) - 1
                        intSumDen = 0
                        dblTemp = 0.0#
                        For intLocus = 0 To Me.NLoci - 1
                            intAllele11 = Me.mGenotypes(intPop1, intInd1, intLocus, 0)
                            intAllele12 = Me.mGenotypes(intPop1, intInd1, intLocus, 1)
                            intAllele21 = Me.mGenotypes(intPop2, intInd2, intLocus, 0)
                            intAllele22 = Me.mGenotypes(intPop2, intInd2, intLocus, 1)
                            If intAllele11 <> -1 AndAlso intAllele12 <> -1 AndAlso intAllele21 <> -1 AndAlso intAllele22 <> -1 Then
                                intSumDen += 1
                                dblTemp += PopulationGenetics.PAllelesShared(intMethod, intAllele11, intAllele12, intAllele21, intAllele22)
                            End If
                        Next intLocus
                        dblTemp /= intSumDen
                        dblD(intPop1, intPop2) += dblTemp
                    Next intInd2
                Next intPop2
            Next intInd1
        Next intPop1
        'average over pairs of individuals and fill in the other half of the matrix
        For intPop1 = 0 To Me.NPops - 1
            For intPop2 = 0 To intPop1 - 1
                dblD(intPop1, intPop2) = dblD(intPop1, intPop2) / (NIndsPerPop(intPop1) * NIndsPerPop(intPop2))
                dblD(intPop2, intPop1) = dblD(intPop1, intPop2)
            Next
        Next
        PAllelesShared_PopToPop = dblD
    End Function


    Public Function D_AllelesShared(ByVal intMethod As Integer) As Double(,)
        Dim dblD(,) As Double
        Dim intNIndsTotal, intRow, intCol, intLocusCount As Integer
        Dim intPop1, intInd1, intPop2, intInd2, intLocus, intAllele11, intAllele12, intAllele21, intAllele22 As Integer
        'determine total number of individuals
        intNIndsTotal = 0
        ' The matrix has one row and one column per individual, in population-then-individual
        ' order, which is the same order IndIDsList returns.
        For intPop1 = 0 To Me.NPops - 1
            intNIndsTotal += NIndsPerPop(intPop1)
        Next
        ReDim dblD(intNIndsTotal - 1, intNIndsTotal - 1)
        For intPop1 = 0 To Me.NPops - 1
            For intInd1 = 0 To Me.NIndsPerPop(intPop1) - 1
                ' intRow and intCol count from 1 and are decremented when indexing. For example,
                ' with populations of 2 and 3 individuals, the second individual of the second
                ' population is row index 3.
                intRow += 1
                intCol = 0
                For intPop2 = 0 To Me.NPops - 1
                    ' Every ordered pair is computed, including each individual against itself and
                    ' both triangles, rather than mirroring as the population-level methods do.
                    For intInd2 = 0 To Me.NIndsPerPop(intPop2) - 1
                        intCol += 1
                        intLocusCount = 0
                        For intLocus = 0 To Me.NLoci - 1
                            intAllele11 = Me.mGenotypes(intPop1, intInd1, intLocus, 0)
                            intAllele12 = Me.mGenotypes(intPop1, intInd1, intLocus, 1)
                            intAllele21 = Me.mGenotypes(intPop2, intInd2, intLocus, 0)
                            intAllele22 = Me.mGenotypes(intPop2, intInd2, intLocus, 1)
                            If intAllele11 <> -1 AndAlso intAllele12 <> -1 AndAlso intAllele21 <> -1 AndAlso intAllele22 <> -1 Then
                                intLocusCount += 1
                                dblD(intRow - 1, intCol - 1) += (1.0# - PopulationGenetics.PAllelesShared(intMethod, intAllele11, intAllele12, intAllele21, intAllele22))
                            End If
                        Next intLocus
                        ' The per-locus sums are accumulated straight into the cell and then
                        ' divided by the number of loci where all four copies were present; a
                        ' count of 0 leaves NaN in the cell.
                        dblD(intRow - 1, intCol - 1) /= intLocusCount
                    Next intInd2
                Next intPop2
            Next intInd1
        Next intPop1
        D_AllelesShared = dblD
    End Function
    Public Function NIndsTotal() As Integer
        Dim i As Integer
        ' For example, individuals per population {10, 12, 8} give 30.
        For i = 0 To mNPops - 1
            NIndsTotal += mNIndsPerPop(i)
        Next
    End Function
    ''' <summary>
    ''' Lists IDs in the same population-then-individual order as the D_AllelesShared rows, so it
    ''' can label that matrix. Default IDs are used when none were loaded.
    ''' </summary>
    Public Function IndIDsList() As String()
        Dim i, j, k As Integer
        Dim strList() As String
        ReDim strList(NIndsTotal() - 1)
        k = 0
        For i = 0 To NPops - 1
            For j = 0 To NIndsPerPop(i) - 1
                ' k is incremented before use, so k - 1 is the 0-based position that matches the
                ' D_AllelesShared row.
                k += 1
                strList(k - 1) = IndIDs(i, j)
            Next
        Next
        IndIDsList = strList
    End Function
    Public Function Ds() As Double(,)
        Dim i, j, k, m As Integer
        Dim dblDs(,) As Double
        Dim dblHomoz1, dblHomoz2, dblXHomoz, dblUnBiasedHomoz1, dblUnBiasedHomoz2, dblTotalHomoz1, dblTotalHomoz2, dblTotalXHomoz As Double
        ReDim dblDs(mNPops - 1, mNPops - 1)
        ' For each pair of populations the method computes -ln(Jxy / sqrt(Jx * Jy)). Jx and Jy are
        ' per-locus homozygosities corrected for sample size, and Jxy is the plain sum of
        ' frequency products; all three are averaged over every locus. The diagonal stays 0.
        For i = 0 To mNPops - 1
            For j = i + 1 To mNPops - 1
                dblTotalHomoz1 = 0.0#
                dblTotalHomoz2 = 0.0#
                dblTotalXHomoz = 0.0#
                For k = 0 To mNLoci - 1
                    dblHomoz1 = 0.0#
                    dblHomoz2 = 0.0#
                    dblXHomoz = 0.0#
                    For m = 0 To mNAlleles(k) - 1
                        dblHomoz1 += (mAlleleFrequencies(i, k, m) ^ 2)
                        dblHomoz2 += (mAlleleFrequencies(j, k, m) ^ 2)
                        dblXHomoz += (mAlleleFrequencies(i, k, m) * mAlleleFrequencies(j, k, m))
                    Next
                    ' The correction (n * sum p^2 - 1) / (n - 1) uses n allele copies. For
                    ' example, p = (0.5, 0.5) with n = 10 gives (5 - 1) / 9 = 0.444; against an
                    ' uncorrected Jxy of 0.5, two identical samples give -ln(0.5 / 0.444) =
                    ' -0.118.
                    dblUnBiasedHomoz1 = ((dblHomoz1 * mSampleSizes(i, k)) - 1.0#) / (mSampleSizes(i, k) - 1)
                    dblUnBiasedHomoz2 = ((dblHomoz2 * mSampleSizes(j, k)) - 1.0#) / (mSampleSizes(j, k) - 1)
                    dblTotalHomoz1 += dblUnBiasedHomoz1
                    dblTotalHomoz2 += dblUnBiasedHomoz2
                    dblTotalXHomoz += dblXHomoz
                Next
                dblTotalHomoz1 /= mNLoci
                dblTotalHomoz2 /= mNLoci
                dblTotalXHomoz /= mNLoci
                If (dblTotalHomoz1 * dblTotalHomoz2) > 0.0# Then
                    dblDs(i, j) = -Math.Log(dblTotalXHomoz / Math.Sqrt(dblTotalHomoz2 * dblTotalHomoz1))
                Else
                    ' Either homozygosity of 0 gives 9999. A negative product that is not exactly
                    ' zero leaves the cell at 0.
                    If dblTotalHomoz1 = 0.0# Then dblDs(i, j) = 9999
                    If dblTotalHomoz2 = 0.0# Then dblDs(i, j) = 9999 '----missing 
                End If
                ' Only the upper triangle is computed, and this line mirrors it so the matrix is
                ' symmetric.
                dblDs(j, i) = dblDs(i, j)
            Next
        Next
        Return dblDs
    End Function
    Public Function DsBottleneck(ByVal Jx As Double) As Double(,)
        Dim i, j, k, m As Integer
        Dim dblTotalXHomoz, dblXHomoz As Double
        Dim dblD(,) As Double
        ReDim dblD(mNPops - 1, mNPops - 1)
        ' The cross term is the same as in Ds, but it is divided by the caller's Jx instead of the
        ' samples' own homozygosities, with no sample-size correction. For example, a mean Jxy of
        ' 0.3 with Jx of 0.6 gives -ln(0.5) = 0.693. A mean Jxy of 0 gives an infinite value.
        For i = 0 To mNPops - 1
            For j = i + 1 To mNPops - 1
                dblTotalXHomoz = 0.0#
                For k = 0 To mNLoci - 1
                    dblXHomoz = 0.0#
                    For m = 0 To mNAlleles(k) - 1
                        dblXHomoz += (mAlleleFrequencies(i, k, m) * mAlleleFrequencies(j, k, m))
                    Next
                    dblTotalXHomoz += dblXHomoz
                Next
                dblTotalXHomoz /= mNLoci
                dblD(i, j) = -Math.Log(dblTotalXHomoz / Jx)
                dblD(j, i) = dblD(i, j)
            Next
        Next
        Return dblD
    End Function
    Public Function NeiJxy(ByVal blnOneMinus As Boolean) As Double(,)
        'computes Nei's Jxy statistic. 
        Dim dblJxy(,), dblTotalAF As Double
        Dim i, j, k, l, intAllele1, intAllele2, intNLocusCount As Integer
        ReDim dblJxy(mNPops - 1, mNPops - 1)
        For i = 0 To mNPops - 1
            For j = i + 1 To mNPops - 1
                intNLocusCount = 0
                For k = 0 To mNLoci - 1
                    dblTotalAF = 0.0#
                    For l = 0 To mNAlleles(k) - 1
                        intAllele1 = mAlleleCounts(i, k, l)
                        intAllele2 = mAlleleCounts(j, k, l)
                        ' Only alleles present in both populations enter the sum, and
                        ' intNLocusCount is incremented once per locus. For example, loci with 3
                        ' and 2 shared alleles divide the total by 2.
                        If intAllele1 * intAllele2 > 0 Then
                            dblTotalAF += mAlleleFrequencies(i, k, l) * mAlleleFrequencies(j, k, l)
                        End If
                    Next
                    ' A locus where either population has no copies contributes 0 but still counts
                    ' in the denominator.
                    intNLocusCount += 1
                    ' The message box appears only if the sum is NaN, naming the pair and the
                    ' locus; the loop then continues with that NaN in the total.
                    If Double.IsNaN(dblTotalAF) = True Then MsgBox("Pop1 = " & Me.PopIDs(i) & ControlChars.CrLf & "Pop2 = " & Me.PopIDs(j) & ControlChars.CrLf & "Locus: " & LocusIDs(k))
                    dblJxy(i, j) += dblTotalAF
                Next
                ' A pair with no shared alleles gives 0.
                dblJxy(i, j) /= intNLocusCount
                dblJxy(j, i) = dblJxy(i, j)
                ' With blnOneMinus, each pair stores 1 minus the mean. For example, per-locus
                ' values 0.3 and 0.5 give 0.4, stored as 0.6. The diagonal stays 0 in both modes.
                If blnOneMinus Then
                    dblJxy(i, j) = 1.0# - dblJxy(i, j)
                    dblJxy(j, i) = dblJxy(i, j)
                End If
            Next
        Next
        Return dblJxy
    End Function
    'Local individuals based assignment based on likelihoods to pop
    Public Function PIndFromPops() As Double(,)
        Dim i, j, k, l, intNLocusCount, intAllele1, intAllele2, intSampleSizeLocus, intNAlleles, Count1, Count2 As Integer
        Dim dblLikelihood, dblLogLInd As Double
        Dim dblL(,) As Double
        ReDim dblL(NPops - 1, NPops - 1)
        ' For each individual in population i and each candidate population k, the method scores
        ' the genotype's mean log-likelihood per typed locus under k's allele counts. These scores
        ' are summed, not averaged, into cell (i, k) over all individuals of i.
        For i = 0 To NPops - 1
            For j = 0 To NIndsPerPop(i) - 1
                For k = 0 To NPops - 1
                    intNLocusCount = 0
                    dblLogLInd = 0
                    For l = 0 To NLoci - 1
                        intAllele1 = Genotypes(i, j, l, 0)
                        intAllele2 = Genotypes(i, j, l, 1)
                        ' Loci with either copy missing are skipped; an individual with no typed
                        ' locus divides 0 by 0 and adds NaN to its cell.
                        If intAllele1 <> -1 AndAlso intAllele2 <> -1 Then
                            intNLocusCount += 1
                            Count1 = AlleleCounts(k, l, intAllele1)
                            Count2 = AlleleCounts(k, l, intAllele2)
                            intSampleSizeLocus = SampleSizes(k, l)
                            intNAlleles = NAlleles(l)
                            'If we have the individual in the samples, subtract constant from counts
                            If i = k Then
                                If intAllele1 = intAllele2 Then
                                    Count1 = Count1 - 2
                                Else
                                    Count1 = Count1 - 1
                                    Count2 = Count2 - 1
                                End If
                                intSampleSizeLocus = intSampleSizeLocus - 2
                            End If
                            ' Each allele count is raised by 1/A, where A is the locus allele
                            ' count. For example, a heterozygote with counts 5 and 3, A = 4 and n
                            ' = 20 gives 2 * 5.25 * 3.25 / (21 * 22) = 0.0739. A homozygote with
                            ' count 6 gives (6 + 0.25 + 1) * 6.25 / 462 = 0.0981, because
                            ' precedence makes the first factor Count1 + 1/A + 1.
                            If intAllele1 = intAllele2 Then
                                dblLikelihood = (Count1 + 1.0# / intNAlleles + 1.0#) * (Count1 + 1.0# / intNAlleles) / ((intSampleSizeLocus + 1) * (intSampleSizeLocus + 2))
                            Else
                                dblLikelihood = 2.0# * (Count1 + 1.0# / intNAlleles) * (Count2 + 1.0# / intNAlleles) / ((intSampleSizeLocus + 1) * (intSampleSizeLocus + 2))
                            End If
                            dblLogLInd += Math.Log(dblLikelihood)
                        End If
                    Next
                    dblL(i, k) += dblLogLInd / intNLocusCount
                Next
            Next
        Next
        Return dblL
    End Function
    ' Non-individual based
    Public Function ThetaWC() As Double
        ' The overall theta statistic (Weir and Cockerham)
        Dim theta As Double
        Dim a, b, c, Nbar, s2, hbar, pbar, sigmaa, h1, h2, atotal, btotal As Double
        Dim i As Integer

        Dim intNPop As Integer
        Dim intPopNum, intIndNum, intLocusNum As Integer
        Dim intAllele1, intAllele2 As Integer

        intNPop = mNPops

        ' The a, b and c components are computed for every allele at every locus. The a terms and
        ' the a + b + c terms are summed separately over everything, and theta is their ratio.
        For intLocusNum = 0 To Me.mNLoci - 1
            For i = 0 To mNAlleles(intLocusNum) - 1
                a = 0.0#
                b = 0.0#
                c = 0.0#
                Nbar = 0.0#
                For intPopNum = 0 To mNPops - 1
                    ' Sample sizes here are individuals with both copies typed, taken from
                    ' NGenotypesPopLocus. Reading that property first also fills
                    ' mNGenotypesPopLocus, which the heterozygote step below reads directly.
                    Nbar += NGenotypesPopLocus(intPopNum, intLocusNum)
                Next
                Nbar = Nbar / intNPop
                s2 = 0.0#
                h1 = 0.0#
                For intPopNum = 0 To mNPops - 1
                    h1 += ((Me.NGenotypesPopLocus(intPopNum, intLocusNum)) ^ 2)
                Next
                ' Despite its name, s2 holds (sum n - sum n^2 / sum n) / (r - 1), where r is the
                ' number of populations. For example, n = 10 and 20 give (30 - 500/30) / 1 =
                ' 13.33.
                s2 = ((intNPop * Nbar - (h1 / (intNPop * Nbar))) / (intNPop - 1))
                pbar = 0.0#
                For intPopNum = 0 To mNPops - 1
                    pbar += (NGenotypesPopLocus(intPopNum, intLocusNum) * mAlleleFrequencies(intPopNum, intLocusNum, i))
                Next
                pbar = pbar / (intNPop * Nbar)
                sigmaa = 0.0#
                For intPopNum = 0 To mNPops - 1
                    sigmaa += (NGenotypesPopLocus(intPopNum, intLocusNum) * ((mAlleleFrequencies(intPopNum, intLocusNum, i) - pbar) ^ 2))
                Next
                ' sigmaa is the size-weighted variance of the allele frequency among populations.
                ' With a single population, r - 1 is 0 and the components become non-finite.
                sigmaa = sigmaa / ((intNPop - 1) * Nbar)
                hbar = 0.0#
                For intPopNum = 0 To mNPops - 1
                    h2 = 0.0#
                    For intIndNum = 0 To mNIndsPerPop(intPopNum) - 1
                        intAllele1 = Me.mGenotypes(intPopNum, intIndNum, intLocusNum, 0)
                        intAllele2 = Me.mGenotypes(intPopNum, intIndNum, intLocusNum, 1)
                        If intAllele1 <> intAllele2 AndAlso intAllele1 <> -1 AndAlso intAllele2 <> -1 Then
                            ' A heterozygote can match allele i in at most one copy, so it adds at
                            ' most 1. The per-population share of heterozygotes carrying allele i
                            ' is then weighted by sample size into hbar.
                            If intAllele1 = i Then h2 += 1
                            If intAllele2 = i Then h2 += 1
                        End If
                    Next
                    h2 = h2 / mNGenotypesPopLocus(intPopNum, intLocusNum)
                    hbar += (mNGenotypesPopLocus(intPopNum, intLocusNum) * h2)
                Next
                hbar = hbar / (intNPop * Nbar)
                a = ((Nbar) / (s2)) * (sigmaa - (1 / (Nbar - 1)) * ((pbar * (1 - pbar)) - (sigmaa * ((intNPop - 1) / intNPop)) - (hbar / 4)))
                b = (Nbar / (Nbar - 1)) * (pbar * (1 - pbar) - (intNPop - 1) * sigmaa / intNPop - (((2 * Nbar) - 1) * hbar / (4 * Nbar)))
                c = hbar / 2
                atotal += a
                btotal += (a + b + c)
            Next
        Next
        ' Theta is set to 0 only when the denominator is exactly 0; a NaN denominator passes the
        ' first test and yields NaN.
        If btotal <> 0.0# Then theta = atotal / btotal
        If btotal = 0.0# Then theta = 0.0#
        ThetaWC = theta
    End Function

    Public Function AlleleListToString() As String
        Dim i, j As Integer
        Dim strOut As String

        'put header
        strOut = "Locus".PadRight(Me.LocusIDsMaxLength) & ControlChars.Tab & _
            "Na".PadRight(Me.MaxL_AlleleIDs) & ControlChars.Tab & "Alleles" & ControlChars.CrLf

        strOut += ControlChars.CrLf

        'output locus name (na) & tab & allele list
        For j = 0 To mNLoci - 1
            ' Each locus row holds the padded ID, the allele count in parentheses, and then the
            ' allele IDs. Every ID except the last is padded to the longest ID plus 2; for
            ' example, 98, 102 and 110 with a longest length of 3 give "98   102  110".
            strOut += mLocusIDs(j).PadRight(LocusIDsMaxLength) & ControlChars.Tab & "(" & mNAlleles(j) & ")" & ControlChars.Tab
            For i = 0 To mNAlleles(j) - 1 'alleles padded to a common width
                If i < mNAlleles(j) - 1 Then strOut += CStr(mAlleleIDs(j, i)).PadRight(Me.MaxL_AlleleIDs + 2)
                ' The last allele ends the row with a line break; a locus with 0 alleles gets no
                ' line break from this loop.
                If i = mNAlleles(j) - 1 Then strOut += (mAlleleIDs(j, i)) & ControlChars.CrLf
            Next i
            If j < NLoci - 1 Then strOut += ControlChars.CrLf
        Next j
        AlleleListToString = strOut
    End Function

    Public Function SampleSizesToString() As String
        'Number of Genotypes at each locus

        Dim i, j, k, intCount As Integer
        Dim strOut As String

        strOut = "Number of genotypes at each locus" & ControlChars.CrLf
        strOut += ControlChars.CrLf

        strOut += Space(PopIDsMaxLength) & ControlChars.Tab

        ' The N column holds the number of individuals in the population, including those missing
        ' data everywhere.
        strOut += "N".PadRight(LocusIDsMaxLength) & ControlChars.Tab
        For j = 0 To NLoci - 1
            strOut += LocusIDs(j).PadRight(LocusIDsMaxLength)
            If j < NLoci - 1 Then strOut += ControlChars.Tab
        Next j
        strOut += ControlChars.CrLf

        For k = 0 To NPops - 1
            strOut += PopIDs(k).PadRight(PopIDsMaxLength) & ControlChars.Tab
            strOut += mNIndsPerPop(k).ToString.PadRight(LocusIDsMaxLength) & ControlChars.Tab
            For j = 0 To mNLoci - 1
                intCount = 0
                For i = 0 To mNIndsPerPop(k) - 1
                    ' An individual counts when at least one copy is present, so "5/?" counts
                    ' here. NGenotypesPopLocus would exclude it, so the two counts can differ.
                    If mGenotypes(k, i, j, 0) > -1 Or mGenotypes(k, i, j, 1) > -1 Then intCount += 1
                Next i
                strOut += intCount.ToString.PadRight(LocusIDsMaxLength)
                If j < NLoci - 1 Then strOut += ControlChars.Tab
            Next j
            If k < NPops - 1 Then strOut += ControlChars.CrLf
        Next k
        SampleSizesToString = strOut
    End Function

    Public Function MissingDataCountsToString() As String
        'Number of individuals missing data for each population at each locus
        Dim i, j, k, intCount As Integer
        Dim strOut, strOut2 As String

        strOut = Space(PopIDsMaxLength) & ControlChars.Tab
        For j = 0 To NLoci - 1
            strOut += LocusIDs(j).PadRight(LocusIDsMaxLength)
            If j < NLoci - 1 Then strOut += ControlChars.Tab
        Next j
        strOut += ControlChars.CrLf

        For k = 0 To NPops - 1
            strOut2 = PopIDs(k).PadRight(PopIDsMaxLength) & ControlChars.Tab
            For j = 0 To NLoci - 1
                intCount = 0
                For i = 0 To mNIndsPerPop(k) - 1
                    ' An individual counts when at least one copy is missing. A half-typed
                    ' individual is therefore counted both here and in SampleSizesToString, and
                    ' the two counts for a cell can add up to more than N.
                    If mGenotypes(k, i, j, 0) = -1 Or mGenotypes(k, i, j, 1) = -1 Then intCount += 1
                Next i
                ' A count of zero is shown as "-" padded to the column width.
                If intCount = 0 Then strOut2 += "-".PadRight(LocusIDsMaxLength)
                If intCount > 0 Then strOut2 += intCount.ToString.PadRight(LocusIDsMaxLength)
                If j < NLoci - 1 Then strOut2 += ControlChars.Tab
            Next j
            If k < NPops - 1 Then strOut2 += ControlChars.CrLf
            strOut += strOut2
        Next k
        MissingDataCountsToString = strOut

    End Function

    Public Function ThetaWCPairwiseToString() As String
        Dim strOut As System.Text.StringBuilder
        Dim i, j As Integer

        Dim dblTheta As Double = ThetaWC() ' returns Weir&Cockerham's (1984) Theta or Fst statistic. Used to determine level of genetic differentiation among populations
        Dim dblThetaPairwise(,) As Double = ThetaWCPairwise() 'uses the method of W&C 1984 for pairwise comparison's of population

        strOut = New System.Text.StringBuilder
        strOut.Append(Space(PopIDsMaxLength) & ControlChars.Tab)
        For i = 0 To mNPops - 1 'print the column header
            ' Column headers are cut to the first 6 characters, which matches the width of a
            ' "0.0000" value; row labels keep their full names.
            strOut.Append(Left(PopIDs(i), 6))
            If i < mNPops - 1 Then strOut.Append(ControlChars.Tab)
        Next i
        strOut.Append(ControlChars.CrLf)

        For j = 0 To mNPops - 1
            strOut.Append(PopIDs(j).PadRight(PopIDsMaxLength) & ControlChars.Tab)
            For i = 0 To NPops - 1
                ' The diagonal is six blanks so the tab-separated columns keep their width.
                If j = i Then strOut.Append("      ")
                If j <> i Then strOut.Append(Format(dblThetaPairwise(j, i), "0.0000"))
                If i < NPops - 1 Then strOut.Append(ControlChars.Tab)
            Next
            If j < mNPops - 1 Then
                strOut.Append(ControlChars.CrLf)
            End If
        Next j
        strOut.Append(ControlChars.CrLf)
        strOut.Append(ControlChars.CrLf)
        strOut.Append("Overall theta = " & Format(dblTheta, "0.0000"))
        ThetaWCPairwiseToString = strOut.ToString
    End Function

    Public Function DsToString() As String
        Dim strOut As System.Text.StringBuilder
        Dim dblDs(,) As Double
        Dim i, j, k As Integer
        Dim intMaxPopLength As Integer = Me.PopIDsMaxLength
        dblDs = Ds()
        strOut = New System.Text.StringBuilder

        strOut.Append(Space(intMaxPopLength) & ControlChars.Tab)
        For i = 0 To mNPops - 1
            strOut.Append((PopIDs(i)).PadRight(intMaxPopLength))
            If i < mNPops - 1 Then strOut.Append(ControlChars.Tab)
        Next i
        strOut.Append(ControlChars.CrLf)

        For j = 0 To mNPops - 1
            strOut.Append(PopIDs(j).PadRight(intMaxPopLength) & ControlChars.Tab)
            For k = 0 To NPops - 1
                ' The diagonal "0" plus 7 blanks is 8 characters, the width of a "0.000000" value.
                If j = k Then strOut.Append("0" & Space(7))
                If j <> k Then strOut.Append(Format(dblDs(j, k), "0.000000"))
                If k < NPops - 1 Then strOut.Append(ControlChars.Tab)
            Next
            If j < mNPops - 1 Then
                strOut.Append(ControlChars.CrLf)
            End If
        Next j
        ' The last row has no line break of its own; the first AppendLine ends it and the second
        ' adds a blank line.
        strOut.AppendLine()
        strOut.AppendLine()
        DsToString = strOut.ToString
    End Function
    Public Function PASToString(ByVal intMethod As Integer) As String
        Dim dblPAS(,) As Double
        dblPAS = PAllelesShared_PopToPop(intMethod)
        ' The matrix is labelled with PopIDs, so default names are used when none were loaded.
        PASToString = ArrayProcedures.MatrixToString(dblPAS, PopIDs, 4)
    End Function


    'computes pairwise theta (Fst) values for each pair of populations
    Public Function ThetaWCPairwise() As Double(,)
        Dim j, k, a, b, m As Integer
        Dim dblTemp, dblA, dblB, dblATotal, dblBTotal, dblNbar, dblS2, dblHbar, dblHbar1, dblHbar2, dblPBar, dblSigmaAPair, dblSigmaBPair, dblSigmaCPair As Double
        Dim intAllele1, intAllele2 As Integer
        ' Pairwise estimates always treat the data as two populations, so r is fixed at 2 in the
        ' formulas below.
        Dim intNPop As Integer = 2
        Dim dblh1, dblh2 As Double
        Dim dblThetaPairwise(,) As Double

        ReDim dblThetaPairwise(mNPops - 1, mNPops - 1)

        ' Counts and frequencies are rebuilt only when frequencies are Nothing; frequencies that
        ' already exist are used as they are.
        If (mAlleleFrequencies Is Nothing) Then CalculateCountsFrequenciesSampleSizes()

        For a = 0 To mNPops - 1
            For b = a + 1 To mNPops - 1
                dblATotal = 0
                dblBTotal = 0

                For m = 0 To mNLoci - 1
                    ' Loci where either population has no allele copies are skipped for that pair.
                    ' If no locus qualifies, both totals stay 0 and the cell becomes 0/0 = NaN.
                    If SampleSizes(a, m) <> 0 AndAlso SampleSizes(b, m) <> 0 Then
                        For k = 0 To mNAlleles(m) - 1
                            dblTemp = 0
                            dblh1 = Me.NGenotypesPopLocus(a, m)
                            dblh2 = Me.NGenotypesPopLocus(b, m)
                            dblA = mAlleleFrequencies(a, m, k)
                            dblB = mAlleleFrequencies(b, m, k)
                            dblNbar = (dblh1 + dblh2) / 2
                            ' For two samples the size-variance term is 2 * nbar - (n1^2 + n2^2) /
                            ' (2 * nbar). For example, n1 = 10 and n2 = 20 give 30 - 500/30 =
                            ' 13.33.
                            dblS2 = (((dblh1 ^ 2) + (dblh2 ^ 2)) / (2 * dblNbar))
                            dblS2 = 2 * dblNbar - dblS2
                            dblPBar = ((dblh1 * dblA) + (dblh2 * dblB)) / (2 * dblNbar)
                            ' dblTemp is the size-weighted variance of the allele frequency
                            ' between the two populations; with r - 1 = 1, no division by r - 1 is
                            ' needed.
                            dblTemp = ((dblh1 * ((dblA - dblPBar) ^ 2)) + (dblh2 * ((dblB - dblPBar) ^ 2))) / (dblNbar)
                            dblHbar1 = 0
                            For j = 0 To mNIndsPerPop(a) - 1
                                intAllele1 = Me.mGenotypes(a, j, m, 0)
                                intAllele2 = Me.mGenotypes(a, j, m, 1)
                                If intAllele1 <> -1 AndAlso intAllele2 <> -1 AndAlso intAllele1 <> intAllele2 Then
                                    If intAllele1 = k Then dblHbar1 += 1
                                    If intAllele2 = k Then dblHbar1 += 1
                                End If
                            Next j
                            ' The heterozygote count is divided by individuals with both copies
                            ' typed; a population with none at this locus gives a non-finite
                            ' share.
                            dblHbar1 = dblHbar1 / dblh1
                            dblHbar2 = 0
                            For j = 0 To mNIndsPerPop(b) - 1
                                intAllele1 = Me.mGenotypes(b, j, m, 0)
                                intAllele2 = Me.mGenotypes(b, j, m, 1)
                                If intAllele1 <> -1 AndAlso intAllele2 <> -1 AndAlso intAllele1 <> intAllele2 Then
                                    If intAllele1 = k Then dblHbar2 += 1
                                    If intAllele2 = k Then dblHbar2 += 1
                                End If
                            Next j
                            dblHbar2 = dblHbar2 / dblh2
                            dblHbar = (dblh1 * dblHbar1 + dblh2 * dblHbar2) / (2 * dblNbar)
                            dblSigmaAPair = (dblNbar / dblS2) * (dblTemp - (1 / (dblNbar - 1)) * ((dblPBar * (1 - dblPBar)) - (dblTemp * (intNPop - 1) / intNPop) - (dblHbar / 4)))
                            dblSigmaBPair = (dblNbar / (dblNbar - 1)) * (dblPBar * (1 - dblPBar) - (intNPop - 1) * dblTemp / intNPop - (((2 * dblNbar) - 1) * dblHbar / (4 * dblNbar)))
                            dblSigmaCPair = dblHbar / 2
                            dblATotal += dblSigmaAPair
                            dblBTotal += (dblSigmaAPair + dblSigmaBPair + dblSigmaCPair)
                        Next k
                    End If
                Next m
                ' Negative estimates are raised to 0. NaN fails the < 0 test and stays in the
                ' matrix.
                dblThetaPairwise(a, b) = dblATotal / dblBTotal
                If dblThetaPairwise(a, b) < 0.0# Then dblThetaPairwise(a, b) = 0.0#
                dblThetaPairwise(b, a) = dblThetaPairwise(a, b)
            Next b
        Next a
        Return dblThetaPairwise

    End Function

    Public Function ThetaWCPairwise_RandomUnion() As Double(,)
        Dim dblA, dblB, dblNbar As Double
        Dim dblPij, dblVar As Double
        Dim k, a, b, m As Integer
        Dim dblh1, dblh2 As Double
        Dim dblL2, dblRho, dblSigmaBBar, dblSigmaABar As Double
        Dim dblThetaPair(,) As Double

        ReDim dblThetaPair(mNPops - 1, mNPops - 1)

        For a = 0 To mNPops - 1 ' For each comparison of popIDs
            For b = a + 1 To mNPops - 1
                dblSigmaABar = 0
                dblSigmaBBar = 0

                ' Unlike ThetaWCPairwise, loci are not skipped when a population has no data
                ' there.
                For m = 0 To mNLoci - 1
                    For k = 0 To mNAlleles(m) - 1
                        dblh1 = Me.NGenotypesPopLocus(a, m)
                        dblh2 = Me.NGenotypesPopLocus(b, m)
                        dblA = mAlleleFrequencies(a, m, k)
                        dblB = mAlleleFrequencies(b, m, k)
                        dblNbar = (dblh1 + dblh2) / 2
                        ' dblL2 is the squared coefficient of variation of the two sample sizes.
                        ' For example, n1 = 10 and n2 = 20 give sqrt(25) / 15 = 0.333, squared
                        ' 0.111, and then rho = 1 - (30 * 0.111) / (29 * 2) = 0.9425.
                        dblL2 = (((dblh1 - dblNbar) ^ 2) + ((dblh2 - dblNbar) ^ 2)) / 2
                        dblL2 = Math.Sqrt(dblL2)
                        dblL2 = dblL2 / dblNbar
                        dblL2 = dblL2 ^ 2
                        dblRho = (1 - ((2 * dblNbar * dblL2) / ((2 * dblNbar - 1) * 2)))
                        dblPij = ((dblh1 * dblA) + (dblh2 * dblB)) / (2 * dblNbar)
                        dblVar = ((dblh1 * ((dblA - dblPij) ^ 2)) + (dblh2 * ((dblB - dblPij) ^ 2))) / (dblNbar)
                        ' The among-population component subtracts the sampling term (p(1-p) -
                        ' var/2) / (2 * nbar - 1) from the frequency variance. Both components are
                        ' summed over every locus and allele before the ratio is taken.
                        dblSigmaABar += dblVar - (1 / (2 * dblNbar - 1)) * (dblPij * (1 - dblPij) - (dblVar / 2))
                        dblSigmaBBar += (dblRho * dblPij * (1 - dblPij) + (dblVar / 2) * (1 + 2 * dblNbar * dblL2 / ((2 * dblNbar - 1) * 2)))
                    Next k
                Next m
                ' As in ThetaWCPairwise, negative values are clamped to 0 and the matrix is
                ' mirrored.
                dblThetaPair(a, b) = dblSigmaABar / dblSigmaBBar
                If dblThetaPair(a, b) < 0.0# Then dblThetaPair(a, b) = 0.0#
                dblThetaPair(b, a) = dblThetaPair(a, b)
            Next b
        Next a
        Return dblThetaPair

    End Function


    Public Sub MakeNJTreeViewFile()
        Dim i As Integer
        Dim strTreeViewFile, strOutTmp, strNeighborJoiningTree As String
        Dim dblMatrix(,) As Double
        'make a neighbor joining tree from Weir and Cockerham's thetas
        dblMatrix = Me.ThetaWCPairwise()
        ' The tree comes from pairwise theta, so it follows the same clamping to 0 and the same
        ' NaN behavior for pairs without shared loci.
        strNeighborJoiningTree = Phylogeny.NJTreeNexusString(dblMatrix)

        ' The user picks the output file through a save dialog before anything is written.
        strTreeViewFile = FileProcedures.Files_GetFileNameToSaveAs("Tree view file | .tre", "Name of File to Create")
        strOutTmp = "#NEXUS" & ControlChars.CrLf
        strOutTmp += ControlChars.CrLf & ControlChars.CrLf
        strOutTmp += "BEGIN TREES;" & ControlChars.CrLf
        strOutTmp += "[!]" & ControlChars.CrLf
        strOutTmp += ControlChars.Tab & "TRANSLATE" & ControlChars.CrLf
        For i = 0 To mNPops - 1
            ' TRANSLATE keys are 0-based population indices, so the first entry reads "0" followed
            ' by a tab and the first population name.
            strOutTmp += ControlChars.Tab & i & ControlChars.Tab & PopIDs(i)
            If i < mNPops - 1 Then strOutTmp += ","
            strOutTmp += ControlChars.CrLf
        Next
        strOutTmp += ControlChars.Tab & ";" & ControlChars.CrLf
        strOutTmp += "UTREE * Fst_Weir&Cockerham_1984 = " & strNeighborJoiningTree & ";" & ControlChars.CrLf
        strOutTmp += "ENDBLOCK;"
        FileProcedures.Files_WriteToFile(strTreeViewFile, strOutTmp)
    End Sub

    Public Function AlleleFrequenciesToString() As String
        'Outputs the allele frequencies of each population, one table per locus
        Dim i, j, b, c, MaxPopIDLength As Integer
        Dim strOut As New System.Text.StringBuilder

        ' MaxPopIDLength ends up as the longest population or locus name, so locus titles and
        ' population labels share one width.
        For j = 0 To mNPops - 1
            If Len(PopIDs(j)) > MaxPopIDLength Then MaxPopIDLength = Len(PopIDs(j))
        Next
        For j = 0 To mNLoci - 1
            If Len(LocusIDs(j)) > MaxPopIDLength Then MaxPopIDLength = Len(LocusIDs(j))
        Next
        For j = 0 To NLoci - 1
            strOut.Append(mLocusIDs(j) & ControlChars.CrLf)
            strOut.Append(" ".PadRight(MaxPopIDLength + 4))
            For i = 0 To NAlleles(j) - 1
                ' Each header cell is two blanks plus the ID left-aligned in 4 characters, and
                ' each value is right-aligned in 6. For example, ID 12 prints as "  12  " above "
                ' 0.25".
                strOut.Append("  " & AlleleIDs(j, i).ToString.PadRight(4))
            Next
            strOut.Append(ControlChars.CrLf)
            For b = 0 To mNPops - 1
                'add pop name
                strOut.Append(PopIDs(b).PadRight(MaxPopIDLength + 4))
                For c = 0 To NAlleles(j) - 1
                    strOut.Append(Format(mAlleleFrequencies(b, j, c), "0.00").PadLeft(6))
                Next
                strOut.Append(ControlChars.CrLf)
            Next
            ' The last row already ends with a line break, so two more leave one blank line
            ' between locus tables.
            If j < NLoci - 1 Then strOut.Append(ControlChars.CrLf & ControlChars.CrLf)
        Next
        AlleleFrequenciesToString = strOut.ToString
    End Function

    Public Function PopLocusTableToString(ByRef D(,) As Double, ByRef blnIncludeAvg As Boolean, ByVal strFormat As String, ByVal strDelimiter As String) As String
        'Returns a table of values with populations as rows and loci as columns
        Dim i, j As Integer, strOut As New System.Text.StringBuilder
        Dim dblLocusAvg(), dblPopAvg() As Double
        Dim intMaxLength As Integer

        'get averages
        ReDim dblPopAvg(NPops - 1)
        ReDim dblLocusAvg(NLoci - 1)

        ' Column width is the larger of the locus-name width and the length of the format string.
        ' For example, "0.0000" gives at least 6, so formatted values fill their column.
        intMaxLength = Math.Max(Me.LocusIDsMaxLength, strFormat.Length)
        If blnIncludeAvg Then
            MsgBox("Avg function not yet available")
        End If
        'output headers
        strOut.Append(Space(PopIDsMaxLength))
        strOut.Append(strDelimiter)
        For i = 0 To NLoci - 1
            strOut.Append(LocusIDs(i).PadRight(intMaxLength))
            If (i < NLoci - 1) Then strOut.Append(strDelimiter)
        Next i
        strOut.Append(ControlChars.CrLf)

        For j = 0 To NPops - 1
            strOut.Append(PopIDs(j).PadRight(PopIDsMaxLength))
            strOut.Append(strDelimiter)
            For i = 0 To NLoci - 1
                strOut.Append(VB.Format(D(j, i), strFormat).PadRight(intMaxLength))
                If (i < NLoci - 1) Then strOut.Append(strDelimiter)
            Next i
            strOut.Append(ControlChars.CrLf)
        Next j

        PopLocusTableToString = strOut.ToString
    End Function
    Public Sub CalculateCountsFrequenciesSampleSizes()
        Dim k As Integer 'loop
        Dim intPopNum, intIndNum, intLocusNum As Integer
        Dim intAllele1, intAllele2 As Integer
        Dim dblFreq As Double
        Dim dblCheck As Double

        ' All three arrays are reallocated, so earlier counts are discarded rather than added to.
        ' Cached results built from the earlier arrays, such as DataMissing, are not reset here.
        ReDim mAlleleCounts(mNPops - 1, NLoci - 1, MaxNAlleles - 1)
        ReDim mAlleleFrequencies(mNPops - 1, NLoci - 1, MaxNAlleles - 1)
        ReDim mSampleSizes(mNPops - 1, NLoci - 1)

        For intPopNum = 0 To mNPops - 1
            For intLocusNum = 0 To mNLoci - 1
                dblCheck = 0
                For intIndNum = 0 To mNIndsPerPop(intPopNum) - 1
                    intAllele1 = Genotypes(intPopNum, intIndNum, intLocusNum, 0)
                    intAllele2 = Genotypes(intPopNum, intIndNum, intLocusNum, 1)
                    ' Each present copy adds 1 to its allele's count and to the copy total. For
                    ' example, genotypes 5/5, 5/7, 7/? and ?/? give allele 5 a count of 3 and
                    ' allele 7 a count of 2, with n = 5, so the frequencies are 0.6 and 0.4.
                    If intAllele1 <> -1 Then
                        mAlleleCounts(intPopNum, intLocusNum, intAllele1) += 1
                        mSampleSizes(intPopNum, intLocusNum) += 1
                    End If
                    If intAllele2 <> -1 Then
                        mAlleleCounts(intPopNum, intLocusNum, intAllele2) += 1
                        mSampleSizes(intPopNum, intLocusNum) += 1
                    End If
                Next
                For k = 0 To NAlleles(intLocusNum) - 1
                    ' A population with no copies at a locus divides 0 by 0, which gives NaN
                    ' frequencies.
                    dblFreq = mAlleleCounts(intPopNum, intLocusNum, k) / mSampleSizes(intPopNum, intLocusNum)
                    mAlleleFrequencies(intPopNum, intLocusNum, k) = dblFreq
                    dblCheck += dblFreq
                Next k
                ' The sum must lie between 0.9999 and 1.00001, otherwise error 9999 is raised. A
                ' NaN sum fails both comparisons, so a locus with no data raises no error.
                If dblCheck < 0.9999 Or dblCheck > 1.00001 Then
                    Err.Raise(9999, , "Object: AlleleCountsInPops" & ControlChars.CrLf & "Problem: Allele frequencies don't sum to 1.0.")
                End If
            Next
        Next
    End Sub

    Public Function HWTestPValuesRoussetRaymond(ByVal NRandomizations As Integer) As Double(,)
        'Monte Carlo test for heterozygote deficiency using the U statistic of Rousset & Raymond (1995).
        'For each pop and locus, the alleles are randomly permuted NRandomizations times and the
        'proportion of permutations whose U value equals or exceeds the observed U is returned as a p-value.
        'A small p-value indicates a deficiency of heterozygotes, which often will be a result of a null allele at the locus.
        Dim i, j, k As Integer
        Dim intAllele1, intAllele2 As Integer
        Dim intGenotype() As Integer
        Dim dblPvalue(,) As Double
        Dim dblU, dblUTemp As Double
        Dim m As Integer 'loop index over replications
        ReDim dblPvalue(Me.NPops - 1, Me.NLoci - 1)

        For j = 0 To Me.NPops - 1
            ' The buffer holds every copy for one population, laid out as pairs. It is reused
            ' across loci, and each locus overwrites all 2n entries before use.
            ReDim intGenotype(Me.NIndsPerPop(j) * 2 - 1)
            For k = 0 To Me.NLoci - 1
                For i = 0 To Me.NIndsPerPop(j) - 1
                    intGenotype(2 * i) = mGenotypes(j, i, k, 0)
                    intGenotype(2 * i + 1) = mGenotypes(j, i, k, 1)
                Next i
                'first calculate the U statistic
                dblU = 0.0#
                For i = 0 To Me.NIndsPerPop(j) - 1
                    intAllele1 = intGenotype(2 * i)
                    intAllele2 = intGenotype(2 * i + 1)
                    If intAllele1 <> -1 AndAlso intAllele2 <> -1 AndAlso intAllele1 = intAllele2 Then
                        ' Each homozygote adds the reciprocal of its allele's frequency. For
                        ' example, a homozygote for an allele at frequency 0.25 adds 4.
                        dblU += 1.0# / mAlleleFrequencies(j, k, intAllele1)
                    End If
                Next i
                For m = 1 To NRandomizations
                    ' The copies are shuffled in place and consecutive pairs form new individuals,
                    ' so each replicate starts from the previous permutation. Missing copies are
                    ' shuffled too, and any pair that contains one is skipped.
                    RandomNumbers.RandomizeArray(intGenotype)
                    dblUTemp = 0.0#
                    For i = 0 To Me.NIndsPerPop(j) - 1
                        intAllele1 = intGenotype(2 * i)
                        intAllele2 = intGenotype(2 * i + 1)
                        If intAllele1 <> -1 AndAlso intAllele2 <> -1 AndAlso intAllele1 = intAllele2 Then
                            dblUTemp += 1.0# / mAlleleFrequencies(j, k, intAllele1)
                        End If
                    Next i
                    ' Permuted U values equal to or larger than the observed U count, ties
                    ' included.
                    If dblUTemp >= dblU Then dblPvalue(j, k) += 1.0#
                Next m
                ' The p-value is the share of replicates reaching the observed U; with
                ' NRandomizations of 0 it is 0/0 = NaN.
                dblPvalue(j, k) /= NRandomizations
            Next
        Next
        HWTestPValuesRoussetRaymond = dblPvalue
    End Function
    Public Function HWTestResultsToString(ByVal NRandomizations As Integer) As String
        Dim strOut As New System.Text.StringBuilder
        Dim dblPvalue(,) As Double
        Dim strFormat As String
        Dim strTable As String

        ' Decimal places grow with the number of replicates. For example, 100 gives "0.00", 500
        ' gives "0.000" and 5000 gives "0.0000".
        If NRandomizations <= 100 Then
            strFormat = "0.00"
        ElseIf NRandomizations <= 1000 Then
            strFormat = "0.000"
        Else
            strFormat = "0.0000"
        End If
        dblPvalue = HWTestPValuesRoussetRaymond(NRandomizations)
        ' The p-value table is laid out with populations as rows and loci as columns, separated by
        ' four spaces.
        strTable = Me.PopLocusTableToString(dblPvalue, False, strFormat, Space(4))

        strOut.Append("Hardy-Weinberg test for heterozygote deficiency" & ControlChars.CrLf)
        strOut.Append(ControlChars.CrLf)
        strOut.Append("This randomization tests uses MonteCarlo randomization as described by Guo & Thompson (1992)" & ControlChars.CrLf)
        strOut.Append("and the 'U' test statistic described by Rousset and Raymond (1995)." & ControlChars.CrLf)
        strOut.Append(ControlChars.CrLf)
        strOut.Append("Interpretation: If the p-value is small, there is a deficiency of heterozygotes - " & ControlChars.CrLf)
        strOut.Append("which may be because there is one or more null alleles at the locus." & ControlChars.CrLf)
        strOut.Append(ControlChars.CrLf)
        strOut.Append("NRandomizations = " & CStr(NRandomizations) & ControlChars.CrLf)
        strOut.Append(ControlChars.CrLf)
        strOut.Append(ControlChars.CrLf)
        strOut.Append(strTable)
        strOut.Append(ControlChars.CrLf)
        strOut.Append(ControlChars.CrLf)
        strOut.Append("Rousset F and M Raymond (1995) Testing heterozygote excess and deficiency. Genetics 140:1413-1419." & ControlChars.CrLf)
        strOut.Append("Guo SW and EA Thompson (1992) Performing the exact test of Hardy-Weinberg proportions for multiple alleles. Biometrics 48:361-372." & ControlChars.CrLf)

        HWTestResultsToString = strOut.ToString
    End Function
End Class
