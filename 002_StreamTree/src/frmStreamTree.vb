' Windows form that drives stream-tree analysis on a network model held in the single field
' mStreamTree. Every analysis menu first makes sure a model is loaded, calling OpenStreamTreeFile
' when the field is Nothing. It then asks CStreamTree or UnrootedTree for results and writes
' tab-delimited text into rtbOutput. Loading shows the parsed network in rtbInput, and closing
' clears both boxes and the model. Other handlers build a StreamTree input file from a genotype
' file, or run repeated simulations that compare stream-tree and neighbour-joining fits in the
' desktop log.
Imports prisanix
Imports prisanix.FileProcedures

Public Class frmStreamTree

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Shared model for every handler; Nothing means no data file is loaded, and the analysis menus
    ''' then prompt for one.
    ''' </summary>
    Dim mStreamTree As CStreamTree

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(frmStreamTree)
    End Sub

    Private Sub frmStreamTree_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Copies only the current selection, and only when the focused control is a RichTextBox.
    ''' </summary>
    Private Sub MenuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCopy.Click
        Try
            'this checks whats on the active control.
            Dim rtb As RichTextBox = Me.ActiveControl
            ' If the active control is not a RichTextBox, the conversion above throws, and the
            ' empty Catch turns the click into a no-op.
            Clipboard.SetDataObject(rtb.SelectedText)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Needs mStreamTree to be set; each caller guarantees this by loading a file first. Now is
    ''' formatted with the current culture's date and time settings.
    ''' </summary>
    Function StreamTreeHeader() As String
        Dim sh As String
        sh = "STREAM TREE OUTPUT" & vbNewLine
        sh = sh & vbNewLine
        sh = sh & "Date:  " & Now & vbNewLine
        sh = sh & "File:  " & mStreamTree.FileName & vbNewLine
        sh = sh & "Data:  " & mStreamTree.Title & vbNewLine
        sh = sh & vbNewLine
        sh = sh & vbNewLine
        Return sh
    End Function

    ''' <summary>
    ''' Fits branch lengths, then lists each stream section's length, followed by every sample
    ''' pair's observed and fitted distance and the overall R squared.
    ''' </summary>
    Private Sub MenuEstimateStreamTreeGeneticDistances_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSTREAMTREE_EstimateBranchLengths.Click

        If mStreamTree Is Nothing Then
            If Not OpenStreamTreeFile() Then
                Exit Sub
            End If
        End If

        Dim i, j, k As Integer
        Dim y As Double() = mStreamTree.EstimateBranchLengths()
        Dim fittedD() As Double = mStreamTree.GeneticDistancesFitted(y)
        ' Starts at 0, so the padding below is as wide as the longest sample ID and never narrower
        ' than the header's blank columns.
        Dim Length_LongestSampleID As Integer
        For i = 0 To mStreamTree.NSamples - 1
            If mStreamTree.SampleIDs(i).Length > Length_LongestSampleID Then
                Length_LongestSampleID = mStreamTree.SampleIDs(i).Length
            End If
        Next


        Dim sh As String
        sh = StreamTreeHeader()
        sh = sh & "STREAM TREE" & vbNewLine
        sh = sh & vbNewLine
        sh = sh & "Stream " & vbTab & "Genetic" & vbNewLine
        sh = sh & "Section" & vbTab & "Distance" & vbNewLine & vbNewLine
        For j = 0 To mStreamTree.NBranches - 1
            ' Section numbers are shown 1-based, while y is indexed from 0.
            sh = sh & j + 1 & vbTab & vbTab & Format(y(j), "0.0000") & vbNewLine
        Next

        sh = sh & vbNewLine & vbNewLine
        sh = sh & "OBSERVED & FITTED GENETIC DISTANCES" & vbNewLine & vbNewLine
        sh = sh & Space(Length_LongestSampleID) & vbTab & Space(Length_LongestSampleID) & vbTab & "Obs D " & vbTab & "Fitted D" & vbNewLine

        ' Pairs are visited in upper-triangle row order (0,1),(0,2)…(1,2)…, and DObs and fittedD
        ' are read at that running index. For example, with 4 samples the pair (1,2) is the fourth
        ' pair, so j = 3. The loop yields n(n-1)/2 rows.
        Dim counter As Integer = 0
        For i = 0 To mStreamTree.NSamples - 1
            For k = i + 1 To mStreamTree.NSamples - 1
                counter = counter + 1
                j = counter - 1
                sh = sh & mStreamTree.SampleIDs(i).PadRight(Length_LongestSampleID) & vbTab
                sh = sh & mStreamTree.SampleIDs(k).PadRight(Length_LongestSampleID) & vbTab
                sh = sh & Format(mStreamTree.DObs(j), "0.0000") & vbTab & Format(fittedD(j), "0.0000") & vbNewLine
            Next
        Next

        sh = sh & vbNewLine
        sh = sh & "R squared = " & Format(mStreamTree.RSquared(y), "0.000")
        sh = sh & vbNewLine
        sh = sh & vbNewLine
        sh = sh & "This output is <Tab> delimited so that it can easily be copied and pasted into a spreadsheet."
        rtbOutput.Text = sh
        tabsStreamTree.SelectedTab = tabOutput
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Builds a neighbour-joining tree from the same distances and saves it as a tree-view file
    ''' chosen by the user. Cancelling the save dialog stops before any tree work.
    ''' </summary>
    Private Sub menuSTREAMTREE_MakeNJTree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSTREAMTREE_MakeNJTree.Click
        If mStreamTree Is Nothing Then
            If Not OpenStreamTreeFile() Then
                Exit Sub
            End If
        End If

        Dim tname As String = Files_GetFileNameToSaveAs("Tree view file | .tre", "Name of File to Create")
        If tname = "" Then
            Exit Sub
        End If
        Me.Refresh()

        Dim t As New UnrootedTree
        ' Any failure while loading the data, building the tree or writing the file shows one
        ' generic message and leaves the output box unchanged.
        Try
            With t
                .UseDataFromArrays(mStreamTree.SampleIDs, mStreamTree.GeneticDistanceMatrix())
                .MakeTreeNJ()
                .MakeTreeViewFile(tname)
            End With
        Catch
            MessageBox.Show("Unable to make tree.", "StreamTree", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End Try
        With Me
            .rtbOutput.Text = "A TreeView file has been saved to " & tname & "."
            .tabsStreamTree.SelectedTab = tabOutput
            .Refresh()
        End With


    End Sub

    ''' <summary>
    ''' Same neighbour-joining tree as above, but it shows observed versus fitted distances instead
    ''' of saving a file. There is no Try here, so an exception from UnrootedTree reaches the
    ''' caller.
    ''' </summary>
    Private Sub MenuSTREAM_NJ_ObsVsFitted_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSTREAMTREE_NJ_CompareOBSVsFitted.Click

        If mStreamTree Is Nothing Then
            If Not OpenStreamTreeFile() Then
                Exit Sub
            End If
        End If

        Dim t As New UnrootedTree
        With t
            .UseDataFromArrays(mStreamTree.SampleIDs, mStreamTree.GeneticDistanceMatrix)
            .MakeTreeNJ()
            rtbOutput.Text = StreamTreeHeader() & .ObsVsFittedDistances_ToString()
            tabsStreamTree.SelectedTab = tabOutput
        End With

    End Sub

    ''' <summary>
    ''' Each of the 100 replicates uses a fresh CStreamTree, so no simulated data carries over
    ''' between rows. Each log row holds the stream-tree R squared, the neighbour-joining R squared,
    ''' then the fitted branch lengths, all tab-separated.
    ''' </summary>
    Private Sub MenuSimulateStreamTree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Simulate stream tree. Calculate RSquared.

        ClearDesktopLog()

        Dim x() As Double
        Dim t As UnrootedTree
        Dim st As CStreamTree
        Dim rst, rstnj As Double

        ' The form's own mStreamTree is never touched, so a loaded data file survives a simulation
        ' run.
        For i As Integer = 1 To 100
            st = New CStreamTree

            st.MakeSimulatedStreamTree()

            x = st.EstimateBranchLengths()
            rst = st.RSquared(x)

            t = New UnrootedTree
            With t
                .UseDataFromArrays(st.SampleIDs, st.GeneticDistanceMatrix())
                .MakeTreeNJ()
                rstnj = .RSquared()
            End With

            WriteToDesktopLog(CStr(rst) & vbTab & CStr(rstnj) & vbTab)
            For j As Integer = 0 To st.NBranches - 1
                WriteToDesktopLog(CStr(x(j)) & vbTab)
            Next
            WriteToDesktopLog(vbNewLine)

        Next
    End Sub

    ''' <summary>
    ''' Same row layout as the plain simulation, run for 1000 replicates of the linear layout.
    ''' ClearDesktopLog2 is cleared, but only the first log is written below.
    ''' </summary>
    Private Sub MenuSimulateLinearStreamSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'simulate linear stream system. Compare RSquared values from
        'STREAMTREE and NJTREE analysis
        ClearDesktopLog()
        ClearDesktopLog2()

        Dim x() As Double
        Dim t As UnrootedTree
        Dim st As CStreamTree
        Dim rst, rstnj As Double

        For i As Integer = 1 To 1000
            st = New CStreamTree

            st.MakeSimulatedStreamTree_LinearSS(8)
            x = st.EstimateBranchLengths()
            rst = st.RSquared(x)

            t = New UnrootedTree
            With t
                .UseDataFromArrays(st.SampleIDs, st.GeneticDistanceMatrix())
                .MakeTreeNJ()
                rstnj = .RSquared()
            End With

            WriteToDesktopLog(CStr(rst) & vbTab & CStr(rstnj) & vbTab)
            For j As Integer = 0 To st.NBranches - 1
                WriteToDesktopLog(CStr(x(j)) & vbTab)
            Next
            WriteToDesktopLog(vbNewLine)

        Next
    End Sub

    ''' <summary>
    ''' Same loop for 1000 replicates of the hierarchical layout. The row width depends on
    ''' st.NBranches for that layout.
    ''' </summary>
    Private Sub MenuSimulateHierarchicalStreamSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'simulate hierarchical stream system. Compare RSquared values 
        'from STREAMTREE and NJTREE analysis

        ClearDesktopLog()

        Dim x() As Double
        Dim t As UnrootedTree
        Dim st As CStreamTree
        Dim rst, rstnj As Double

        For i As Integer = 1 To 1000
            st = New CStreamTree

            st.MakeSimulatedStreamTree_Hierarchy8()
            x = st.EstimateBranchLengths()
            rst = st.RSquared(x)

            t = New UnrootedTree
            With t
                .UseDataFromArrays(st.SampleIDs, st.GeneticDistanceMatrix())
                .MakeTreeNJ()
                rstnj = .RSquared()
            End With

            WriteToDesktopLog(CStr(rst) & vbTab & CStr(rstnj) & vbTab)
            For j As Integer = 0 To st.NBranches - 1
                WriteToDesktopLog(CStr(x(j)) & vbTab)
            Next
            WriteToDesktopLog(vbNewLine)

        Next
    End Sub

    Private Sub MenuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuAbout.Click
        MessageBox.Show("For more information, contact: " & vbNewLine & vbNewLine & _
                        "Jane Doe" & vbNewLine & _
                        "Department of Ecology" & vbNewLine & _
                        "Example University" & vbNewLine & _
                        "Springfield, ST 00000" & vbNewLine & vbNewLine & _
                        "contact@university.example", "StreamTree", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub MenuOpenStreamTree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuOpenStreamTree.Click
        OpenStreamTreeFile()
    End Sub

    ''' <summary>
    ''' Returns False when the dialog is cancelled (Exit Function leaves the default False) or when
    ''' parsing fails. A True result means mStreamTree is ready for the analysis handlers.
    ''' </summary>
    Private Function OpenStreamTreeFile() As Boolean
        ' The previous model is replaced only once a file name was given.
        Dim fn As String = Files_GetFileNameToOpen("StreamTree |*.txt", "Name of file to open")
        If fn = "" Then
            Exit Function
        End If
        mStreamTree = New CStreamTree
        Me.Refresh()
        If mStreamTree.OpenDataFile_BranchListFormat(fn) Then
            rtbInput.Text = mStreamTree.NetworkToString()
            tabsStreamTree.SelectedTab = tabInput
            Me.Refresh()
            Return True
        Else
            ' A failed parse leaves no model, not the previous one, so the next analysis menu
            ' prompts for a file again.
            mStreamTree = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes a StreamTree skeleton holding the title, sample list, a placeholder section count and
    ''' every pairwise theta. The user must then complete it by hand before it can be opened.
    ''' </summary>
    Private Sub MenuMakeStreamTreeFileFromGenepop(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuMakeStreamTreeFile.Click

        MessageBox.Show("This function will assist you in creating a 'StreamTree' file from a 'Genepop' file. " & _
        "You will first be asked to open a Genepop file. " & _
        "This program will then read the population ID's from the file, " & _
        "and calculate Weir and Cockerham's theta for all pairwise comparisons. " & _
        "This information will be used to make a StreamTree file. " & _
        "You will have to open this file up and then specify which sections of streams are between which populations.", _
        "StreamTree", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Dim fn As String = Files_GetFileNameToOpen("GENEPOP (*.*)|*.*", "Open a GENEPOP file")
        If fn = "" Then
            Exit Sub
        End If
        Me.Refresh()

        ' Both file names are collected before the genotype file is parsed, so cancelling either
        ' dialog does no work.
        Dim fn2 As String = Files_GetFileNameToSaveAs("StreamTree | *.txt", "Name of StreamTree file to create")
        If fn2 = "" Then
            Exit Sub
        End If
        Me.Refresh()

        Dim g As CGenotypesInSamples
        g = New CGenotypesInSamples
        If Not g.ReadGENEPOPFile(fn) Then
            MessageBox.Show("Unable to open GENEPOP file.", "StreamTree", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If


        Dim w(,) As Double
        ' Indexed by population position. Only the upper triangle (i < j) is read below.
        w = g.ThetaWCPairwise()

        ' Used to pad IDs so the distance column lines up.
        Dim longestpopid As Integer = g.PopIDsMaxLength

        'make string to save to file
        Dim sb As New System.Text.StringBuilder
        sb.Append("TITLE = " & g.ID & vbNewLine)
        sb.Append("SAMPLES = ")
        Dim i, j As Integer
        For i = 0 To g.NPops - 1
            sb.Append(g.PopIDs(i))
            ' Comma-separated IDs, with the newline only after the last one. For populations A, B,
            ' C this gives "SAMPLES = A, B, C".
            If i < g.NPops - 1 Then
                sb.Append(", ")
            Else
                sb.Append(vbNewLine)
            End If
        Next
        ' "???" is left for the user to replace with the real number of stream sections.
        sb.Append("NSECTIONS =  ???" & vbNewLine)
        ' Same upper-triangle pair order as the DObs listing, so A, B, C yield the lines A-B, A-C,
        ' B-C.
        For i = 0 To g.NPops - 2
            For j = i + 1 To g.NPops - 1
                sb.Append(g.PopIDs(i).PadRight(longestpopid) & " " & g.PopIDs(j).PadRight(longestpopid) & vbTab & Format(w(i, j), "0.0000") & vbNewLine)
            Next
        Next

        ' The file is only written after every line has been built, so a parse failure above
        ' leaves no partial file.
        Files_WriteToFile(fn2, sb.ToString)

        MessageBox.Show("Done", "StreamTree", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Resets to the no-data state, so the next analysis will prompt for a file.
    ''' </summary>
    Private Sub MenuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuClose.Click
        With Me
            .rtbInput.Text = ""
            .rtbOutput.Text = ""
            .mStreamTree = Nothing
            .tabsStreamTree.SelectedTab = .tabInput
            .Update()
        End With
    End Sub
End Class
