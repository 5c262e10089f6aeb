''' <summary>
''' Describes a set of sampled demes linked by a constant migration matrix rather than by a tree of
''' splits.
''' </summary>
Public Class CMigrationHistory

    Public ID As String
    Public NLoci As Integer 'number of loci missing data will induce certain populations not to be sampled at certain loci
    Public NSamples As Integer 'also the number of pops which are present
    Public NGenesPerSample() As Integer 'number of genes sampled for each subpopulations
    Public u As Double 'average mutation rate to be modeled
    Public Ne() As Integer '(constant) effective population size for each subpopulation
    Public MutationModel As String 'identifier for the mutational model to be used
    Public M(,) As Double 'a migration matrix with M[i,j]: the forward in time probability that an individual in population i is an immigrant from population j


    ''' <summary>
    ''' Island model: every pair of distinct demes exchanges migrants at the same rate, with the
    ''' total rate mmM spread evenly over the other demes.
    ''' </summary>
    Public Sub MakeMigEvoHist_IslandModel(ByVal mmNLoci As Integer, ByVal mmNGenesPerSample As Integer, ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)

        Dim i, j As Integer 'indices
        Dim Mtemp(,) As Double 'temporary identity of the migration matrix as it is being constructed

        'create the migration matrix
        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel

        ReDim Me.NGenesPerSample(0 To mmNPops - 1)
        ReDim Me.Ne(0 To mmNPops - 1)

        For i = 0 To mmNPops - 1

            NGenesPerSample(i) = mmNGenesPerSample
            Ne(i) = mmNe

        Next

        'create the migration matrix
        ReDim M(0 To mmNPops - 1, 0 To mmNPops - 1)

        For i = 0 To mmNPops - 1

            For j = 0 To mmNPops - 1


                If j <> i Then
                    ' For example, 5 pops with mmM = 0.2 gives 0.05 for each off-diagonal entry.
                    M(i, j) = mmM / (mmNPops - 1)
                ElseIf j = i Then
                    ' The rest of the row stays at home, so each row sums to 1.
                    M(i, j) = (1 - mmM)
                End If


            Next

        Next

    End Sub

    ''' <summary>
    ''' Two-dimensional stepping stones on a square grid, numbered row by row. mmNPops must be a
    ''' perfect square, otherwise error 9999 is raised. Entries are set symmetrically, and pairs
    ''' that are not neighbours stay 0.
    ''' </summary>
    Public Sub MakeMigEvoHist_GridSteppingStones(ByVal mmNLoci As Integer, ByVal mmNGenesPerSample As Integer, ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)

        If Math.Sqrt(mmNPops) <> Int(Math.Sqrt(mmNPops)) Then Call Err.Raise(9999)
        Dim NRows As Integer = Math.Sqrt(mmNPops)

        Dim i, j As Integer 'indices
        Dim Mtemp(,) As Double 'temporary identity of the migration matrix as it is being constructed
        Dim Row, Col As Integer
        Dim NorthPop, SouthPop, EastPop, WestPop As Integer

        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel

        ReDim Me.NGenesPerSample(0 To mmNPops - 1)
        ReDim Me.Ne(0 To mmNPops - 1)

        For i = 0 To mmNPops - 1

            NGenesPerSample(i) = mmNGenesPerSample
            Ne(i) = mmNe

        Next

        ReDim M(0 To mmNPops - 1, 0 To mmNPops - 1)

        For i = 0 To mmNPops - 1

            Row = RowOfMatrix(i, NRows)
            Col = ColumnOfMatrix(i, NRows)
            ' With 9 pops (a 3 x 3 grid), pop 4 has north 1, south 7, west 3 and east 5.
            NorthPop = i - NRows
            SouthPop = i + NRows
            WestPop = i - 1
            EastPop = i + 1

            'north migration
            If NorthPop > 0 Then M(i, NorthPop) = mmM : M(NorthPop, i) = mmM
            'south migration
            If SouthPop < mmNPops - 1 Then M(i, SouthPop) = mmM : M(SouthPop, i) = mmM
            'west migration
            If WestPop >= 0 Then
                ' The same-row test stops east/west steps from wrapping onto the next row. For
                ' example, in a 3 x 3 grid pop 3 is not linked to pop 2.
                If RowOfMatrix(WestPop, NRows) = Row Then M(i, WestPop) = mmM : M(WestPop, i) = mmM
            End If
            'east migration
            If EastPop <= mmNPops - 1 Then
                If RowOfMatrix(EastPop, NRows) = Row Then M(i, EastPop) = mmM : M(EastPop, i) = mmM
            End If


        Next

    End Sub
    ''' <summary>
    ''' Returns a 1-based row for a 0-based index in a row-major grid. For example, i = 4 with 3
    ''' columns gives row 2.
    ''' </summary>
    Public Function RowOfMatrix(ByVal i As Integer, ByVal NColumns As Integer) As Integer

        RowOfMatrix = Int(i / NColumns) + 1

    End Function

    ''' <summary>
    ''' Returns a 1-based column for a 0-based index. For example, i = 4 with 3 columns gives column
    ''' 2.
    ''' </summary>
    Public Function ColumnOfMatrix(ByVal i As Integer, ByVal NRows As Integer) As Integer

        ColumnOfMatrix = (i Mod NRows) + 1

    End Function

    ''' <summary>
    ''' mmM must be at least mmNPops x mmNPops. Its values are copied one by one, so later changes
    ''' to the caller's array do not reach M.
    ''' </summary>
    Public Sub MakeMigEvoHist_ArbitraryMigrationMatrix(ByVal mmNLoci As Integer, ByVal mmNGenesPerSample As Integer, ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmM(,) As Double, ByVal mmU As Double, ByVal mmMutationModel As String)

        Dim i, j As Integer 'indices
        'create the migration matrix
        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel

        ReDim Me.NGenesPerSample(0 To mmNPops - 1)
        ReDim Me.Ne(0 To mmNPops - 1)

        For i = 0 To mmNPops - 1

            NGenesPerSample(i) = mmNGenesPerSample
            Ne(i) = mmNe

        Next

        'create the migration matrix
        ReDim M(0 To mmNPops - 1, 0 To mmNPops - 1)

        For i = 0 To mmNPops - 1

            For j = 0 To mmNPops - 1

                M(i, j) = mmM(i, j)

            Next
        Next


    End Sub
    ''' <summary>
    ''' Linear stepping stones: each deme exchanges migrants only with its immediate neighbours at
    ''' rate mmM. The two end demes have one neighbour each, and the diagonal stays 0.
    ''' </summary>
    Public Sub MakeMigEvoHist_LinearSteppingStones(ByVal mmNLoci As Integer, ByVal mmNGenesPerSample As Integer, ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)

        Dim i, j As Integer 'indices

        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel

        ReDim Me.NGenesPerSample(0 To mmNPops - 1)
        ReDim Me.Ne(0 To mmNPops - 1)

        For i = 0 To mmNPops - 1

            NGenesPerSample(i) = mmNGenesPerSample
            Ne(i) = mmNe

        Next


        ReDim M(0 To mmNPops - 1, 0 To mmNPops - 1)

        For i = 0 To mmNPops - 1

            If i > 0 Then M(i, i - 1) = mmM
            If i < mmNPops - 1 Then M(i, i + 1) = mmM


        Next


    End Sub
    ''' <summary>
    ''' Returns True only when every step completes. Every early exit returns False. Lines are
    ''' looked up by their leading key. Non-numeric values after "=" make the implicit numeric
    ''' conversions throw.
    ''' </summary>
    Public Function ReadMigrationEvolutionaryHistoryFromFile(Optional ByVal strPath As String = "") As Boolean
        'This function expects to receive a text file with a specific file structure 
        Dim OpenSuccessfully, bFound As Boolean
        Dim f, i, j, k As Integer 'incices
        Dim Lines() As String
        Dim NumberToSample() As Integer

        Dim strTemp1, strTemp2, strTemp3, strTemp4 As String


        Dim tempString, strID As String
        Dim mutationRate As Double


        If strPath = "" Then
            Call Files_ReadArrayFromTextFileSelectedByUser("Evolutionary History (*.*)|*.*", strPath, Lines, OpenSuccessfully)
            If OpenSuccessfully = False Then Exit Function
        Else
            Files_ReadArrayFromFilePath(strPath, Lines)
        End If

        'search the file to set all the needed variables

        'get the identifier for the file
        strTemp1 = "ID="
        tempString = Arrays_StringFromArrayBeginningWith(Lines, strTemp1)
        ID = Strings_StringAfterString(tempString, "=", False)

        'get the number of samples
        strTemp1 = "NUMBER OF SAMPLES="
        tempString = Arrays_StringFromArrayBeginningWith(Lines, strTemp1)
        NSamples = Strings_StringAfterString(tempString, "=", False)
        ' A missing or zero sample count stops the read before any arrays are sized from it.
        If NSamples = 0 Then
            MessageBox.Show("Unable to identify how many samples to simulate. The EVH file must have a line beginning: 'NUMBER OF SAMPLES='", " ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        'get the number of loci
        i = Arrays_IndexOfStringBeginningWithString(Lines, "NUMBER OF LOCI=")
        tempString = Lines(i)
        strTemp4 = Strings_StringAfterString(tempString, "=", False)
        NLoci = strTemp4


        i = Arrays_IndexOfStringBeginningWithString(Lines, "MUTATION MODEL=")
        tempString = Lines(i)
        strTemp3 = Strings_StringAfterString(tempString, "MUTATION MODEL=", False)
        ' Only IAM and K_IAM are accepted. Any other model returns False.
        Select Case strTemp3
            Case "IAM"

            Case "K_IAM"

            Case Else
                MsgBox("Can't decide what the mutational model is. Available choices are: IAM,  K_IAM")
                Exit Function
        End Select
        MutationModel = strTemp3

        i = Arrays_IndexOfStringBeginningWithString(Lines, "MUTATION RATE=")
        tempString = Lines(i)

        ' For IAM the rate must be written as an exponent, "MUTATION RATE=10^-x". The text after
        ' the 18-character prefix becomes x, so "10^-4" gives u = 0.0001.
        If strTemp3 <> "K_IAM" And strTemp3 <> "K_SSM" Then
            If Left(tempString, 18) <> "MUTATION RATE=10^-" Then
                Call Err.Raise(9999)
            End If
            tempString = Mid(tempString, 19, Len(tempString) - 18)
            Me.u = 10 ^ -CDbl(tempString)

        Else

            If Right(tempString, 4) = "10^-" Then
                Call Err.Raise(9999)
            End If
            ' For K_IAM the rate is read as a plain number.
            tempString = Strings_StringAfterString(tempString, "MUTATION RATE=", False)
            Me.u = tempString

        End If

        ReDim NumberToSample(0 To NSamples - 1)

        strTemp1 = "NUMBER OF GENES SAMPLED="
        i = Arrays_IndexOfStringBeginningWithString(Lines, strTemp1)
        tempString = Lines(i)
        strTemp2 = Strings_StringAfterString(tempString, "=", False)
        ' Expects a comma-separated list of at least NSamples gene counts, one per sample.
        Dim tempSplit() As String = Strings_SplitStringIntoArray(strTemp2, ","c, ","c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar)
        For j = 0 To NSamples - 1
            NumberToSample(j) = tempSplit(j)
        Next
        NGenesPerSample = NumberToSample


        'get the effective population size through time
        ReDim Me.Ne(0 To Me.NSamples - 1)
        strTemp1 = "BEGIN Ne"
        ' Each line after "BEGIN Ne" holds one population. Its second tab- or space-separated
        ' field is taken as Ne.
        i = Arrays_IndexOfStringBeginningWithString(Lines, strTemp1)
        For j = 0 To Me.NSamples - 1

            i = i + 1
            tempString = Lines(i)
            Call Strings_GetNextString(tempString, strTemp3, "TAB", "SPACE", "", "", "", "")
            Call Strings_GetNextString(tempString, strTemp4, "TAB", "SPACE", "", "", "", "")
            Me.Ne(j) = strTemp4

        Next

        ReadMigrationEvolutionaryHistoryFromFile = True
    End Function
End Class
