' Reads a GENEPOP-style genotype text file into arrays indexed by population, individual, locus
' and allele copy, then derives allele counts, sample sizes and frequencies from them and renders
' them as text. ReadGENEPOPFile fills every array, along with the inherited locus and allele
' fields it sets (mID, mLocusIDs, mNLoci, mNAlleles, mAlleleIDs, mMaxNAlleles). It first stores
' the raw allele codes, records each distinct code per locus, sorts those codes, and then rewrites
' each genotype as an index into the sorted mAlleleIDs, with -1 marking a missing copy.
' RandomlySelectedAllele, the string builders and the padded-ID properties only read these arrays,
' so a successful read must come first. The padded IDs and the allele-count text are built once,
' cached, and cleared at the start of each read.
Partial Public Class CGENEPOPGenotypes
    Inherits CGenotypeData

    Private mPopIDs() As String
    Private mPopIDsPadded() As String
    Private mstrFileName As String
    Private mNPops As Int32
    Private mNIndsPerPop() As Int32
    ''' <summary>
    ''' Sized to the largest population, so rows for smaller populations have unused trailing slots
    ''' past NIndsPerPop(pop).
    ''' </summary>
    Private mIndIDs(,) As String
    Private mIndIDsPadded(,) As String
    ''' <summary>
    ''' Indexed (population, locus, sorted allele index); each entry is that allele's count divided
    ''' by the sample size for the same population and locus.
    ''' </summary>
    Private mAlleleFrequencies(,,) As Double
    ''' <summary>
    ''' Indexed (population, locus, sorted allele index); each entry counts the non-missing allele
    ''' copies of that allele.
    ''' </summary>
    Private mAlleleCounts(,,) As Int32
    ''' <summary>
    ''' Indexed (population, individual, locus, copy 0 or 1). After a read, each entry is a sorted
    ''' allele index or -1 for a missing copy.
    ''' </summary>
    Private mGenotypes(,,,) As Int32
    Private mMaxNIndsPerPop As Int32
    ''' <summary>
    ''' Number of non-missing allele copies per population and locus, so a diploid individual adds
    ''' 0, 1 or 2.
    ''' </summary>
    Private mSampleSizes(,) As Int32
    ''' <summary>
    ''' Cached result of AlleleCountsToString; Nothing until that method first runs after a read.
    ''' </summary>
    Private mstrAlleleCountsToString As String

    Public ReadOnly Property FileName() As String
        Get
            Return mstrFileName
        End Get
    End Property
    Public ReadOnly Property NPops() As Int32
        Get
            Return mNPops
        End Get
    End Property
    Public ReadOnly Property PopIDs() As String()
        Get
            Return mPopIDs
        End Get
    End Property
    Public ReadOnly Property Genotypes() As Int32(,,,)
        Get
            Return mGenotypes
        End Get
    End Property
    Public ReadOnly Property AlleleCounts() As Int32(,,)
        Get
            Return mAlleleCounts
        End Get
    End Property
    Public ReadOnly Property SampleSizes() As Int32(,)
        Get
            Return mSampleSizes
        End Get
    End Property
    Public ReadOnly Property AlleleFrequencies() As Double(,,)
        Get
            Return mAlleleFrequencies
        End Get
    End Property
    Public ReadOnly Property IndIDs() As String(,)
        Get
            Return mIndIDs
        End Get
    End Property
    Public ReadOnly Property NIndsPerPop() As Int32()
        Get
            Return mNIndsPerPop
        End Get
    End Property
    Public ReadOnly Property MaxNIndsPerPop() As Int32
        Get
            Return mMaxNIndsPerPop
        End Get
    End Property

    ''' <summary>
    ''' Returns a sorted allele index for the locus, drawn by picking a random individual of the
    ''' population and a random copy. Draws that land on a missing copy (-1) are discarded and the
    ''' draw is repeated.
    ''' </summary>
    Public Function RandomlySelectedAllele(ByVal pop As Int32, ByVal locus As Int32) As Int32
        Dim intAllele As Int32
        Do
            Dim intInd As Int32 = RandomNumbers.RandomInteger(0, NIndsPerPop(pop) - 1)
            ' The value from Random01 is used directly as the copy index, the last dimension of
            ' mGenotypes.
            intAllele = mGenotypes(pop, intInd, locus, RandomNumbers.Random01())
        Loop While intAllele = -1
        Return intAllele
    End Function

    ''' <summary>
    ''' Returns True once all arrays are filled. It returns False after a cancelled file dialog, a
    ''' failed read, or any parse problem, and every parse problem shows a message first.
    ''' </summary>
    Public Function ReadGENEPOPFile(Optional ByVal strPath As String = "") As Boolean
        Dim blnFileRead As Boolean
        Dim intFirstPopLine As Int32
        Dim strGenotype As String = Nothing
        Dim strIndID As String = Nothing
        Dim strPopID As String = Nothing
        Dim a As Int32
        Dim intAllele1 As Int32
        Dim intAllele2 As Int32
        Dim intAlleleIndex() As Int32
        Dim blnAlleleSeen(,) As Boolean
        Dim strLines(0) As String

        Try
            ' An empty path lets the user pick the file; otherwise the given path is read
            ' directly.
            If strPath = "" Then
                Files_ReadArrayFromTextFileSelectedByUser("GENEPOP (*.*)|*.*", strPath, strLines, blnFileRead)
                If Not blnFileRead Then Return False
            ElseIf Files_ReadArrayFromFilePath(strPath, strLines) = False Then
                Return False
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to open the file.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try

        Try
            ' Supplies the FileName property.
            mstrFileName = Strings_FileNameFromPath(strPath)
        Catch ex As Exception
            MessageBox.Show("error reading file path: ." & strPath)
        End Try

        ' Blank lines are removed before any line is indexed, so the title is always strLines(0)
        ' and each POP block's lines are consecutive.
        Files_RemoveBlankLinesFromArray(strLines)
        ' A second read on this instance starts from empty counts, maxima and cached texts.
        mNPops = 0 : mNLoci = 0 : mMaxNIndsPerPop = 0 : mMaxNAlleles = 0
        mPopIDsPadded = Nothing : mIndIDsPadded = Nothing : mLocusIDsPadded = Nothing : mstrAlleleCountsToString = Nothing

        Dim o As Int32
        Dim p As Int32
        Dim q As Int32
        Dim intSorted() As Int32
        Dim s As Int32
        Dim t As Int32
        Dim intNLines As Int32 = strLines.Length
        If intNLines = 0 Then
            MessageBox.Show("The file seems to be empty.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return False
        End If

        Try
            ' The first non-blank line is the title and is kept in mID.
            mID = strLines(0)
        Catch ex As Exception
            MessageBox.Show("There was an error reading the title.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return False
        End Try

        Dim v As Int32
        Dim intPopLines() As Int32
        Dim strLine As String
        Dim intSlash As Int32
        Dim strFirst As String
        Dim strSecond As String
        Dim strLeft As String
        Dim strRight As String

        ' find the first line that starts with POP
        For s = 1 To intNLines - 1
            ' The title (line 0) is free text and is skipped. intFirstPopLine stays 0 when no POP
            ' line exists, and that case is rejected below.
            If UCase(Left(strLines(s), 3)) = "POP" Then
                intFirstPopLine = s
                Exit For
            End If
        Next s
        If intFirstPopLine = 0 Then
            MessageBox.Show("The first population could not be found; or it was on the very first line of the file.", " ", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' locus names are either on one line separated by commas, or one per line
        Try
            If intFirstPopLine = 2 Then
                mLocusIDs = strLines(1).Split(","c)
                mNLoci = mLocusIDs.Length
                For t = 0 To mNLoci - 1
                    mLocusIDs(t) = mLocusIDs(t).Trim(ControlChars.Tab, " "c)
                Next t
            End If
            If intFirstPopLine > 2 Then
                mNLoci = intFirstPopLine - 1
                ReDim mLocusIDs(mNLoci - 1)
                For t = 0 To mNLoci - 1
                    mLocusIDs(t) = strLines(t + 1)
                Next t
            End If
        Catch ex As Exception
            MessageBox.Show("Error reading locus names.", " ", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try

        If mNLoci = 0 Then
            MessageBox.Show("No loci were found.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return False
        End If

        ReDim mNAlleles(mNLoci - 1)
        ' Room for 1000 populations; a larger file goes past these bounds and lands in the catch
        ' below.
        ReDim intPopLines(999)
        ReDim mNIndsPerPop(999)

        Try
            ' From the first POP on, each POP line opens a new population and every other line
            ' counts as one individual of the current population.
            For s = intFirstPopLine To intNLines - 1
                If UCase(Left(strLines(s), 3)) = "POP" Then
                    mNPops = mNPops + 1
                    intPopLines(mNPops - 1) = s
                Else
                    mNIndsPerPop(mNPops - 1) = mNIndsPerPop(mNPops - 1) + 1
                End If
            Next s
        Catch ex As Exception
            MessageBox.Show("Error counting the number of populations/samples in the file.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return False
        End Try

        ' Trim to the actual population count now that it is known.
        ReDim Preserve intPopLines(mNPops - 1)
        ReDim Preserve mNIndsPerPop(mNPops - 1)
        ReDim mPopIDs(mNPops - 1)

        If mNPops = 0 Then
            MessageBox.Show("No populations were found.", "Subroutine: Open GENEPOP File", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' population names
        Try
            For v = 0 To mNPops - 1
                s = intPopLines(v)
                strLine = strLines(s)
                ' A name after "POP" on the same line wins, stripped of spaces, tabs, line breaks
                ' and colons; e.g. "POP: Lake1" gives "Lake1". Otherwise the first individual's
                ' line supplies it.
                If Len(strLine) > 3 Then
                    strPopID = Right(strLine, Len(strLine) - 3)
                    strPopID = strPopID.Trim(" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, ":"c)
                Else
                    ' When the POP line is the last line, s + 1 is past the end and the catch
                    ' reports an error.
                    strLine = strLines(s + 1)
                    If Left(strLine, 1) = "," Then
                        ' The first individual has no ID before its comma, so a numbered name is
                        ' used, counting from 1.
                        strPopID = "Pop-" & CStr(v + 1)
                    Else
                        Strings_GetNextString(strLine, strPopID, "COMMA", "", "", "", "", "")
                        strPopID = strPopID.Trim(" "c, ","c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
                    End If
                End If
                mPopIDs(v) = strPopID
            Next v
        Catch ex As Exception
            MessageBox.Show("Error reading population names.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return False
        End Try

        ' The largest population sets the second dimension of the per-individual arrays.
        For v = 0 To mNPops - 1
            If mNIndsPerPop(v) > mMaxNIndsPerPop Then mMaxNIndsPerPop = mNIndsPerPop(v)
        Next v

        ' Allele codes index blnAlleleSeen directly, so codes from 1 to 999 fit. mAlleleIDs gets
        ' the same width here and is narrowed once the allele counts are known.
        ReDim blnAlleleSeen(mNLoci - 1, 999)
        ReDim mAlleleIDs(mNLoci - 1, 999)
        ReDim mIndIDs(mNPops - 1, mMaxNIndsPerPop - 1)
        ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)

        ' individuals and genotypes
        For v = 0 To mNPops - 1
            For o = 0 To mNIndsPerPop(v) - 1
                ' Individual o of population v is the o-th line after that population's POP line.
                s = intPopLines(v) + o + 1
                strLine = strLines(s)
                ' A line that starts with a comma has no ID and gets "Ind-" plus its 0-based
                ' position; otherwise Strings_GetNextString splits the ID off at a comma.
                If Left(strLine, 1) = "," Then
                    strIndID = "Ind-" & CStr(o)
                    strLine = strLine.Trim(" "c, ControlChars.Tab, ","c)
                Else
                    Strings_GetNextString(strLine, strIndID, "COMMA", "", "", "", "", "")
                    strIndID = strIndID.Trim(" "c, ControlChars.Tab)
                End If
                mIndIDs(v, o) = strIndID

                Try
                    For t = 0 To mNLoci - 1
                        ' One genotype token per locus, separated by spaces or tabs.
                        Strings_GetNextString(strLine, strGenotype, "SPACE", "TAB", "", "", "", "")
                        ' Slash form: "12/105" gives 12 and 105. A "?" on either side makes both
                        ' copies 0, which counts as missing.
                        If strGenotype.Contains("/") Then
                            intSlash = strGenotype.IndexOf("/")
                            strFirst = Left(strGenotype, intSlash)
                            strSecond = Right(strGenotype, strGenotype.Length - intSlash - 1)
                            If strFirst = "?" Then
                                intAllele1 = 0
                                intAllele2 = 0
                            Else
                                intAllele1 = CInt(strFirst)
                            End If
                            If strSecond = "?" Then
                                intAllele2 = 0
                                intAllele1 = 0
                            Else
                                intAllele2 = CInt(strSecond)
                            End If
                        Else
                            ' Fixed-width form. A 2-character token holds one character per copy,
                            ' with A, C, G, T mapped to 1 to 4. A 4-character token holds two
                            ' digits per copy, e.g. "0912" gives 9 and 12. A 6-character token
                            ' holds three digits per copy, e.g. "105110" gives 105 and 110. "0000"
                            ' gives 0 and 0, so it is missing.
                            Select Case Len(strGenotype)
                                Case 2
                                    strLeft = Left(strGenotype, 1)
                                    strRight = Right(strGenotype, 1)
                                    If strLeft.ToUpper = "A" Then strLeft = "1"
                                    If strLeft.ToUpper = "C" Then strLeft = "2"
                                    If strLeft.ToUpper = "G" Then strLeft = "3"
                                    If strLeft.ToUpper = "T" Then strLeft = "4"
                                    If strRight.ToUpper = "A" Then strRight = "1"
                                    If strRight.ToUpper = "C" Then strRight = "2"
                                    If strRight.ToUpper = "G" Then strRight = "3"
                                    If strRight.ToUpper = "T" Then strRight = "4"
                                    If strLeft = "?" Then
                                        intAllele1 = 0
                                        intAllele2 = 0
                                    Else
                                        intAllele1 = CInt(strLeft)
                                    End If
                                    If strRight = "?" Then
                                        intAllele1 = 0
                                        intAllele2 = 0
                                    Else
                                        intAllele2 = CInt(strRight)
                                    End If
                                Case 4
                                    intAllele1 = CInt(Left(strGenotype, 2))
                                    intAllele2 = CInt(Right(strGenotype, 2))
                                Case 6
                                    intAllele1 = CInt(Left(strGenotype, 3))
                                    intAllele2 = CInt(Right(strGenotype, 3))
                                Case Else
                                    MessageBox.Show("Problem reading genotype at line " & CStr(s + 1) & ControlChars.CrLf & ControlChars.CrLf & "IndID = " & mIndIDs(v, o) & ControlChars.CrLf & "Locus = " & mLocusIDs(t) & ControlChars.CrLf & "Genotype = " & strGenotype, "Subroutine: OpenGENEPOPFile", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Return False
                            End Select
                        End If

                        ' A code of 0 means missing and is never recorded. A code seen for the
                        ' first time at this locus is appended to mAlleleIDs in order of
                        ' appearance, and the per-locus and overall allele maxima grow with it.
                        If intAllele1 > 0 AndAlso Not blnAlleleSeen(t, intAllele1) Then
                            mNAlleles(t) = mNAlleles(t) + 1
                            If mNAlleles(t) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(t)
                            blnAlleleSeen(t, intAllele1) = True
                            mAlleleIDs(t, mNAlleles(t) - 1) = intAllele1
                        End If
                        If intAllele2 > 0 AndAlso Not blnAlleleSeen(t, intAllele2) Then
                            mNAlleles(t) = mNAlleles(t) + 1
                            If mNAlleles(t) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(t)
                            blnAlleleSeen(t, intAllele2) = True
                            mAlleleIDs(t, mNAlleles(t) - 1) = intAllele2
                        End If
                        ' Raw allele codes are stored for now; they are replaced by sorted indexes
                        ' once every locus is read.
                        mGenotypes(v, o, t, 0) = intAllele1
                        mGenotypes(v, o, t, 1) = intAllele2
                    Next t
                Catch ex As Exception
                    ' A code that is not a number, or a slash code above 999, gets the same message.
                    MessageBox.Show("Problem reading genotype at line " & CStr(s + 1) & ControlChars.CrLf & ControlChars.CrLf & "IndID = " & mIndIDs(v, o) & ControlChars.CrLf & "Locus = " & mLocusIDs(t) & ControlChars.CrLf & "Genotype = " & strGenotype, "Subroutine: OpenGENEPOPFile", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End Try
            Next o
        Next v

        ReDim mSampleSizes(mNPops - 1, mNLoci - 1)
        ' The allele dimension is sized to mMaxNAlleles, so loci with fewer alleles leave trailing
        ' entries at 0.
        ReDim mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        ' ReDim Preserve may change only the last dimension, which narrows mAlleleIDs from 1000
        ' slots to mMaxNAlleles while keeping the codes.
        ReDim Preserve mAlleleIDs(mNLoci - 1, mMaxNAlleles - 1)

        ' sort the alleles and convert genotypes to allele indexes
        For t = 0 To mNLoci - 1
            ' Lookup from raw code to sorted index, rebuilt for each locus.
            ReDim intAlleleIndex(999)
            ReDim intSorted(mNAlleles(t) - 1)
            For a = 0 To mNAlleles(t) - 1
                intSorted(a) = mAlleleIDs(t, a)
            Next a
            ' E.g. codes seen in the order 112, 104, 108 sort to 104, 108, 112 with indexes 0, 1,
            ' 2, so a genotype 112/104 becomes 2/0.
            Array.Sort(intSorted)
            For a = 0 To mNAlleles(t) - 1
                p = intSorted(a)
                mAlleleIDs(t, a) = p
                intAlleleIndex(p) = a
            Next a
            For v = 0 To mNPops - 1
                For o = 0 To mNIndsPerPop(v) - 1
                    p = mGenotypes(v, o, t, 0)
                    ' Missing copies become -1 and are left out of both the sample size and the
                    ' counts; each other copy adds 1 to both.
                    If p = 0 Then
                        mGenotypes(v, o, t, 0) = -1
                    Else
                        q = intAlleleIndex(p)
                        mGenotypes(v, o, t, 0) = q
                        mSampleSizes(v, t) = mSampleSizes(v, t) + 1
                        mAlleleCounts(v, t, q) = mAlleleCounts(v, t, q) + 1
                    End If
                    p = mGenotypes(v, o, t, 1)
                    If p = 0 Then
                        mGenotypes(v, o, t, 1) = -1
                    Else
                        q = intAlleleIndex(p)
                        mGenotypes(v, o, t, 1) = q
                        mSampleSizes(v, t) = mSampleSizes(v, t) + 1
                        mAlleleCounts(v, t, q) = mAlleleCounts(v, t, q) + 1
                    End If
                Next o
            Next v
        Next t

        ReDim mAlleleFrequencies(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        For v = 0 To mNPops - 1
            For t = 0 To mNLoci - 1
                For a = 0 To mNAlleles(t) - 1
                    ' E.g. counts 3 and 5 out of 8 copies give 0.375 and 0.625. When every copy at
                    ' a population and locus is missing, this is 0 / 0, which gives NaN rather
                    ' than an exception.
                    mAlleleFrequencies(v, t, a) = mAlleleCounts(v, t, a) / mSampleSizes(v, t)
                Next a
            Next t
        Next v
        Return True
    End Function

    ''' <summary>
    ''' Builds a table for each locus, with population names padded to the longest name plus 4 and
    ''' counts right-aligned in 6-character columns. The text is cached after the first call and
    ''' rebuilt only after another file is read.
    ''' </summary>
    Public Function AlleleCountsToString() As String
        Dim a As Int32
        Dim b As Int32
        Dim intMaxLength As Int32
        Dim i As Int32
        Dim strAll As String = Nothing
        ' Only the first call after a read builds the text; later calls return the cached string.
        If mstrAlleleCountsToString = "" Then
            Dim strLocus As String
            For i = 0 To mNPops - 1
                If Len(PopIDs(i)) > intMaxLength Then intMaxLength = Len(PopIDs(i))
            Next i
            For b = 0 To NLoci - 1
                strLocus = ""
                strLocus = strLocus & "Locus: " & mLocusIDs(b) & ControlChars.CrLf
                ' The header row starts with blanks as wide as the name column, so the allele
                ' codes line up above their count columns.
                strLocus &= " ".PadRight(intMaxLength + 4)
                For a = 0 To NAlleles(b) - 1
                    strLocus &= CStr(AlleleIDs(b, a)).PadLeft(6)
                Next a
                strLocus &= ControlChars.CrLf
                For i = 0 To mNPops - 1
                    strLocus &= PopIDs(i).PadRight(intMaxLength + 4)
                    For a = 0 To NAlleles(b) - 1
                        strLocus &= CStr(mAlleleCounts(i, b, a)).PadLeft(6)
                    Next a
                    strLocus &= ControlChars.CrLf
                Next i
                ' A blank line separates locus blocks, but none follows the last one.
                If b < NLoci - 1 Then strLocus &= ControlChars.CrLf
                strAll &= strLocus
            Next b
            mstrAlleleCountsToString = strAll
        End If
        Return mstrAlleleCountsToString
    End Function

    ''' <summary>
    ''' Writes one block per population: its padded name, then one line per individual with its
    ''' padded ID, a tab, and tab-separated "code/code" genotypes. The first code is right-aligned
    ''' and the second left-aligned in 3 characters, e.g. "  9/12 ", and missing copies print as
    ''' "???".
    ''' </summary>
    Public Function GenotypesToString() As String
        Dim intAllele1 As Int32
        Dim intAllele2 As Int32
        Dim sb As New System.Text.StringBuilder()
        ' Raises error 9999 when no file has been read yet.
        If Genotypes Is Nothing Then Err.Raise(9999)
        Dim i As Int32
        Dim j As Int32
        Dim k As Int32
        For k = 0 To mNPops - 1
            sb.Append(PopIDsPadded(k) & ControlChars.CrLf)
            For i = 0 To mNIndsPerPop(k) - 1
                sb.Append(IndIDsPadded(k, i) & ControlChars.Tab)
                For j = 0 To mNLoci - 1
                    intAllele1 = Genotypes(k, i, j, 0)
                    intAllele2 = Genotypes(k, i, j, 1)
                    If intAllele1 = -1 Then
                        sb.Append("???")
                    Else
                        ' Genotypes hold sorted indexes, so mAlleleIDs turns them back into the
                        ' file's allele codes.
                        sb.Append(CStr(mAlleleIDs(j, intAllele1)).PadLeft(3))
                    End If
                    sb.Append("/")
                    If intAllele2 = -1 Then
                        sb.Append("???")
                    Else
                        sb.Append(CStr(mAlleleIDs(j, intAllele2)).PadRight(3))
                    End If
                    If j < mNLoci - 1 Then sb.Append(ControlChars.Tab)
                Next j
                ' No line break after a population's last individual; the two breaks below end the
                ' block and leave one blank line.
                If i < NIndsPerPop(k) - 1 Then sb.Append(ControlChars.CrLf)
            Next i
            sb.Append(ControlChars.CrLf & ControlChars.CrLf)
        Next k
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Every ID is padded to the longest individual ID across all populations, so the genotype
    ''' columns align in GenotypesToString. The padded array is built on first use and cleared by
    ''' each read.
    ''' </summary>
    Public ReadOnly Property IndIDsPadded() As String(,)
        Get
            Dim a As Int32
            Dim intMaxLength As Int32
            If mIndIDsPadded Is Nothing Then
                ReDim mIndIDsPadded(mNPops - 1, mMaxNIndsPerPop - 1)
                Dim intPop As Int32
                For intPop = 0 To mNPops - 1
                    For a = 0 To mNIndsPerPop(intPop) - 1
                        If Len(mIndIDs(intPop, a)) > intMaxLength Then intMaxLength = Len(mIndIDs(intPop, a))
                    Next a
                Next intPop
                For intPop = 0 To mNPops - 1
                    For a = 0 To mNIndsPerPop(intPop) - 1
                        mIndIDsPadded(intPop, a) = mIndIDs(intPop, a).PadRight(intMaxLength)
                    Next a
                Next intPop
            End If
            Return mIndIDsPadded
        End Get
    End Property

    ''' <summary>
    ''' Population names are padded to the longest name, built on first use and cleared by each
    ''' read.
    ''' </summary>
    Public ReadOnly Property PopIDsPadded() As String()
        Get
            Dim a As Int32
            Dim intMaxLength As Int32
            If mPopIDsPadded Is Nothing Then
                ReDim mPopIDsPadded(mNPops - 1)
                For a = 0 To mNPops - 1
                    If Len(mPopIDs(a)) > intMaxLength Then intMaxLength = Len(mPopIDs(a))
                Next a
                For a = 0 To mNPops - 1
                    mPopIDsPadded(a) = mPopIDs(a).PadRight(intMaxLength)
                Next a
            End If
            Return mPopIDsPadded
        End Get
    End Property
End Class
