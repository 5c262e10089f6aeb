''' <summary>
''' A nested grouping of samples. Level 0 holds the samples themselves, each higher level groups the
''' taxa of the level below, and the last level is the top.
''' </summary>
Public Class Hierarchy

    Public ID As String
    Public LevelIDs() As String
    Public TaxaIDs(,) As String

    Public NLevels As Integer
    Public NTaxa As Integer
    Public NSamples As Integer
    Public NTaxaInLevel() As Integer
    Public NTaxaInTaxa(,) As Integer
    Public MaxNTaxaInLevel As Integer
    Public MaxNTaxaInTaxon As Integer
    Public TaxaInTaxa(,,) As Integer
    Public LevelOfTaxon() As Integer

    Public Containers(,,) As Integer

    ''' <summary>
    ''' The first line names the levels, separated by tab, space or comma. Each later line is one
    ''' sample: its ID, then the taxon it belongs to at each higher level. Level-0 entries are
    ''' indexed by position in PopIDs, not by file line. Returns False on a blank line, an unknown
    ''' sample name or a cancelled dialog.
    ''' </summary>
    Public Function OpenHierarchyFile(ByRef PopIDs() As String, Optional ByVal strPath As String = "") As Boolean

        Dim strFileArray() As String
        Dim blnFileOpened As Boolean
        If strPath = "" Then
            Files_ReadArrayFromTextFileSelectedByUser("GENEPOP (*.*)|*.*", strPath, strFileArray, blnFileOpened)
            ' Jumping past the assignment leaves the function's default return value of False.
            If blnFileOpened = False Then GoTo getout
        Else
            Files_ReadArrayFromFilePath(strPath, strFileArray)
        End If

        Files_RemoveBlankLinesFromArray(strFileArray)

        Dim blnTaxonInTaxon As Boolean
        Dim blnTaxonInLevel As Boolean
        Dim NTaxonInTaxon As Integer
        Dim TaxaInLevel(,) As String
        Dim iSample, iLevel, iTaxon, iTaxonInLevel, iTaxonInTaxon, iLevelSample, iTaxonSample, iLevelTaxon, iLevelTaxoninTaxon As Integer
        Dim strWork As String
        Dim strTemp As String
        Dim iLine, NLines As Integer
        Dim iCol As Integer
        Dim context As Integer
        Dim PopNum As Integer

        'Clean the file of leading TABs or SPACEs
        NLines = strFileArray.GetLength(0)
        For iLine = 0 To NLines - 1
            ' A line that becomes empty after stripping is rejected as well.
            strFileArray(iLine) = Strings_StringWithoutJunk(strFileArray(iLine), "SPACE", "TAB", "", "", "", "")
            If strFileArray(iLine) = "" Then
                MsgBox("Blank lines are detected in the 'Hierarchy' file. Please remove them before proceeding.")
                Return (False)
            End If
        Next

        ' The first line is the header, so each remaining line is one sample.
        NSamples = NLines - 1

        'Count the number of levels.
        strWork = strFileArray(0)
        ' Fields are consumed from strWork until nothing is left, so a header with three names
        ' gives NLevels 3.
        Do
            NLevels += 1
            Strings_GetNextString(strWork, strTemp, "TAB", "SPACE", "COMMA", "", "", "")
        Loop While strWork <> ""

        'Now Populate the array of Levels
        ReDim LevelIDs(NLevels - 1)
        strWork = strFileArray(0)
        For iLevel = 0 To NLevels - 1
            Strings_GetNextString(strWork, strTemp, "TAB", "SPACE", "COMMA", "", "", "")
            LevelIDs(iLevel) = strTemp
        Next

        'Populate the array of Taxa Ids
        ReDim TaxaInLevel(NLevels - 1, NSamples - 1)
        For iLine = 1 To NLines - 1
            PopNum = iLine - 1

            strWork = strFileArray(iLine)
            For iLevel = 0 To NLevels - 1
                Strings_GetNextString(strWork, strTemp, "TAB", "SPACE", "COMMA", "", "", "")
                TaxaInLevel(iLevel, PopNum) = strTemp
            Next
        Next

        'Specify field definitions and populate field
        ReDim Containers(NLevels - 1, NSamples - 1, NLevels - 1)
        ' Containers(0, sample, level) holds the index of the taxon containing the sample at each
        ' level, and -1 marks an unfilled slot.
        FillArray(Containers, -1)
        ReDim NTaxaInLevel(NLevels - 1)
        ReDim TaxaIDs(NLevels - 1, NSamples - 1)
        For iSample = 0 To NSamples - 1
            strTemp = TaxaInLevel(0, iSample)

            'Find the number of the population in the PopULation ID array: PopIDs
            iCol = System.Array.IndexOf(PopIDs, strTemp)
            If iCol = -1 Then
                MsgBox("Sample name '" & strTemp & "' found in file that doesn't match data file that is open.")
                Return (False)
            End If

            'Use that population number to key the values in the NTaxaInTaxa,
            'TaxaInTaxa, NTaxaInLevel and TaxaIDs arrays
            TaxaIDs(0, iCol) = PopIDs(iCol)

            'Populate the Containers array
            Containers(0, iCol, 0) = iCol
            For context = 1 To NLevels - 1
                strTemp = TaxaInLevel(context, iSample)
                blnTaxonInTaxon = False
                'Loop through the taxa in the taxon to see if it is already there
                For iTaxonInLevel = 0 To NTaxaInLevel(context)
                    If strTemp = TaxaIDs(context, iTaxonInLevel) Then
                        iTaxon = iTaxonInLevel
                        blnTaxonInTaxon = True
                        Exit For
                    End If
                Next
                ' New taxa are numbered per level in the order they first appear in the file.
                If blnTaxonInTaxon = False Then
                    'If not, add it to the taxa within the taxon and increment
                    'this counter of how many taxa there are in the taxon
                    NTaxaInLevel(context) += 1
                    iTaxon = NTaxaInLevel(context) - 1
                    TaxaIDs(context, iTaxon) = strTemp
                End If
                Containers(0, iCol, context) = iTaxon
            Next context

        Next iSample
        ' Level 0 has one taxon per sample.
        NTaxaInLevel(0) = NSamples

        ' NTaxaInTaxa(level, taxon) counts the distinct level-1 taxa directly inside a taxon, and
        ' TaxaInTaxa lists their indices, with -1 for unused slots. Both are sized by NSamples
        ' because no level holds more taxa than there are samples.
        ReDim NTaxaInTaxa(NLevels - 1, NSamples - 1)
        ReDim TaxaInTaxa(NLevels - 1, NSamples - 1, NSamples - 1)
        For iLevel = 0 To NLevels - 1
            For iTaxon = 0 To NSamples - 1
                For iTaxonInTaxon = 0 To NSamples - 1
                    TaxaInTaxa(iLevel, iTaxon, iTaxonInTaxon) = -1
                Next
            Next
        Next

        ' Each sample links its taxon one level down to its taxon at this level. The search stops
        ' a child from being listed twice when several samples share it.
        For iSample = 0 To NSamples - 1
            For iLevel = 1 To NLevels - 1
                iTaxonInLevel = Containers(0, iSample, iLevel - 1)
                iTaxon = Containers(0, iSample, iLevel)
                blnTaxonInLevel = False
                'Loop through the taxa in the taxon to see if it is already there
                For iTaxonInTaxon = 0 To NTaxaInTaxa(iLevel, iTaxon) - 1
                    If TaxaInTaxa(iLevel, iTaxon, iTaxonInTaxon) = iTaxonInLevel Then
                        blnTaxonInLevel = True
                        Exit For
                    End If
                Next iTaxonInTaxon

                If blnTaxonInLevel = False Then
                    NTaxaInTaxa(iLevel, iTaxon) += 1
                    NTaxonInTaxon = NTaxaInTaxa(iLevel, iTaxon)
                    TaxaInTaxa(iLevel, iTaxon, NTaxonInTaxon - 1) = iTaxonInLevel
                End If
            Next
        Next

        'Make an inventory of all of the containers within the levels and create an array of them.
        For iLevelSample = 1 To NLevels - 2
            For iLevelTaxon = 0 To NTaxaInLevel(iLevelSample)
                For iTaxonSample = 0 To NSamples - 1
                    If Containers(0, iTaxonSample, iLevelSample) = iLevelTaxon Then
                        For iLevelTaxoninTaxon = iLevelSample To NLevels - 1
                            Containers(iLevelSample, iLevelTaxon, iLevelTaxoninTaxon) = Containers(0, iTaxonSample, iLevelTaxoninTaxon)
                        Next
                        Exit For
                    End If
                Next
            Next
        Next


        OpenHierarchyFile = True
getout:

    End Function

    ''' <summary>
    ''' Draws a nested random sample from the top down. Every top-level taxon is kept.
    ''' NSamplesPerTaxon(l) is the number of level-l taxa drawn inside each selected level-(l+1)
    ''' taxon. Returns the level-0 indices that were drawn.
    ''' </summary>
    Public Function SelectSamplesFromHierarchy(ByRef NSamplesPerTaxon() As Integer) As Integer()

        Dim iLevel, NTaxa, iLevTaxon, iLevTaxonSample, iSampleSet, iSelected, iLevTaxoninTaxon As Integer
        Dim NSampleSets As Integer
        Dim NSampled() As Integer
        Dim TaxaSelected() As Integer
        Dim NSampledInTaxon As Integer
        Dim NSamplesToBeSampled As Integer
        Dim AllTaxaSelected(,) As Integer
        Dim SelectedSampleNos() As Integer

        ReDim NSampled(NLevels - 1)
        NSampled(NLevels - 1) = NTaxaInLevel(NLevels - 1)

        'This loop will:
        'Populate the NSampled array that informs the user
        For iLevel = NLevels - 2 To 0 Step -1
            ' For example, with 3 levels, 2 top taxa, NSamplesPerTaxon(1) = 3 and
            ' NSamplesPerTaxon(0) = 4, NSampled is (24, 6, 2), giving 24 sample sets.
            NSampled(iLevel) = NSampled(iLevel + 1) * NSamplesPerTaxon(iLevel)
        Next
        NSampleSets = NSampled(0)

        'Populate the TaxaSelected array which will contain all of the taxa selected in the levels and the samples selected in
        'the last level.
        ReDim TaxaSelected(NSampleSets - 1)
        ReDim AllTaxaSelected(NLevels - 1, NSampleSets - 1)
        For iSampleSet = 0 To NTaxaInLevel(NLevels - 1) - 1
            AllTaxaSelected(NLevels - 1, iSampleSet) = iSampleSet
        Next
        For iLevel = NLevels - 2 To 0 Step -1
            NSamplesToBeSampled = NSamplesPerTaxon(iLevel)
            NTaxa = NSampled(iLevel + 1)

            iLevTaxonSample = 0
            For iLevTaxon = 0 To NTaxa - 1
                iLevTaxoninTaxon = AllTaxaSelected(iLevel + 1, iLevTaxon)
                NSampledInTaxon = NTaxaInTaxa(iLevel + 1, iLevTaxoninTaxon)
                ' Draws positions within the parent's child list. These are mapped through
                ' TaxaInTaxa to taxon indices at iLevel.
                SelectedSampleNos = RandomIntegers(NSamplesToBeSampled, 0, NSampledInTaxon - 1)
                For iSelected = 0 To NSamplesToBeSampled - 1
                    ' Draws are written contiguously, so the children of selected parent k fill
                    ' slots k*n to k*n+n-1, where n is NSamplesToBeSampled.
                    AllTaxaSelected(iLevel, iLevTaxonSample) = TaxaInTaxa(iLevel + 1, iLevTaxoninTaxon, SelectedSampleNos(iSelected))
                    iLevTaxonSample += 1
                Next
            Next
        Next

        'Populate the array that has deignations of which samples are going to be in the sample sets.
        For iSampleSet = 0 To NSampleSets - 1
            TaxaSelected(iSampleSet) = AllTaxaSelected(0, iSampleSet)
        Next

        SelectSamplesFromHierarchy = TaxaSelected

    End Function
    ''' <summary>
    ''' Lists the whole hierarchy from each top-level taxon down. The final Left call drops the two
    ''' characters of the last vbNewLine.
    ''' </summary>
    Public Function HierarchyToString() As String

        Dim strOut As String = ""
        Dim iTaxon As Integer

        For iTaxon = 0 To NTaxaInLevel(NLevels - 1) - 1
            strOut = strOut & TaxonString(NLevels - 1, iTaxon)
        Next iTaxon
        strOut = Left(strOut, strOut.Length - 2)

        Return strOut

    End Function
    ''' <summary>
    ''' Recursively writes one line per taxon, followed by the taxa it contains. Each line is
    ''' indented 3 spaces per level below the top, so with 3 levels a sample line gets 6 spaces. The
    ''' recursion stops at level 0.
    ''' </summary>
    Public Function TaxonString(ByVal level As Integer, ByVal taxon As Integer) As String
        Dim TaxonOut As String

        TaxonOut = Space((NLevels - level - 1) * 3) & TaxaIDs(level, taxon) & vbNewLine

        If level > 0 Then
            For iTaxonInTaxon As Integer = 0 To NTaxaInTaxa(level, taxon) - 1
                TaxonOut = TaxonOut & TaxonString(level - 1, TaxaInTaxa(level, taxon, iTaxonInTaxon))
            Next
        End If
        Return TaxonOut
    End Function

End Class
