''' <summary>
''' Holds a title, a square distance matrix that is symmetric once read, one ID per row and the
''' number of populations. The arrays are returned as they are, not as copies.
''' </summary>
Public Class DistanceMatrix
    Private mTitle As String
    Private mD(,) As Double
    Private mIDs() As String
    Private mNPops As Int32

    Public ReadOnly Property Title() As String
        Get
            Return mTitle
        End Get
    End Property
    Public ReadOnly Property D() As Double(,)
        Get
            Return mD
        End Get
    End Property

    Public ReadOnly Property IDs() As String()
        Get
            Return mIDs
        End Get
    End Property
    Public ReadOnly Property NPops() As Int32
        Get
            Return mNPops
        End Get
    End Property

    Public Sub WriteDistancesToMEGADistanceFile(ByVal strPath As String)
        If strPath = "" Then
            strPath = Files_GetFileNameToSaveAs("MEGA file | *.meg", "Name of File to Create")
        End If
        ' MEGA's distance format: a header, one #ID line per population, then the lower-left rows,
        ' each population's distances to the populations listed before it.
        Dim i, j As Int32
        Dim strOut As String = "#mega" & ControlChars.NewLine & "!Title " & mTitle & ";" & ControlChars.NewLine
        strOut = strOut & "!Format DataType=Distance DataFormat=LowerLeft NTaxa=" & mNPops & ";" & ControlChars.NewLine & ControlChars.NewLine
        For i = 0 To mNPops - 1
            strOut = strOut & "#" & mIDs(i) & ControlChars.NewLine
        Next i
        For i = 1 To mNPops - 1
            strOut = strOut & ControlChars.NewLine
            For j = 0 To i - 1
                strOut = strOut & " " & Format(mD(i, j), "0.0000")
            Next j
        Next i
        Files_WriteToFile(strPath, strOut & ControlChars.NewLine)
    End Sub


    ' File format
    ' - title on first line
    ' - all subsequent lines contain pop ID and then distances
    ' e.g,
    ' Distance between Lake composites
    ' Aniakchak             0.0000
    ' Arolik                0.0000    0.0000
    ' Becharof              0.0249    0.0388    0.0000
    ' Chalek                0.1106    0.0970    0.1074    0.0000
    ' Chignik               0.0141    0.0096    0.0329    0.1016    0.0000
    ' etc
    ' or 
    ' Distance between Lake composites
    ' Pop1             0.0000
    ' Pop2          0.0000    0.0000
    ' Pop3          0.0249    0.0388    0.0000
    ' Pop4         0.1106    0.0970    0.1074    0.0000
    ' Pop5            0.0141    0.0096    0.0329    0.1016    0.0000
    ' etc
    Public Function ReadMatrixFromTextFile(Optional ByVal strPath As String = "") As Boolean
        ' An empty path makes the user pick a file. If the dialog is also cancelled, the function
        ' returns False.
        If strPath = "" Then
            strPath = Files_GetFileNameToOpen("Text File |*.txt", "Name of file containing distance matrxix?")
        End If
        If strPath = "" Then Return False
        Dim strData(0) As String
        If Files_ReadArrayFromFilePath(strPath, strData) = False Then Return False ' if cancel button clicked on messagebox
        Files_RemoveBlankLinesFromArray(strData)
        mTitle = strData(0)
        ' The first non-blank line is the title, and every later line is one population, so the
        ' number of populations is the line count minus one.
        mNPops = strData.Length - 1
        ReDim mIDs(mNPops - 1)
        Dim i As Int32
        Dim strLine As String
        ReDim mD(mNPops - 1, mNPops - 1)
        Dim strData2 As String
        Dim j As Int32
        Try
            For i = 0 To mNPops - 1
                strLine = strData(i + 1)
                ' The population ID is the first space- or tab-delimited field of the line.
                Strings_GetNextString(strLine, mIDs(i), " ", ControlChars.Tab, "", "", "", "")
                strData2 = ""
                ' Row i supplies the i values to the left of the diagonal, then the diagonal
                ' itself. Each value is mirrored into the upper triangle.
                For j = 0 To i
                    Strings_GetNextString(strLine, strData2, " ", ControlChars.Tab, "", "", "", "")
                    mD(i, j) = CDbl(strData2)
                    mD(j, i) = mD(i, j)
                Next j
                ' Text still left after the expected fields means the row has more values than its
                ' position allows. The read is reported and fails.
                If strLine.Length > 0 Then
                    MessageBox.Show("There seems to be extra text in data for  " & IDs(i) & "." & ControlChars.CrLf & ControlChars.CrLf & "The extra text is: '" & strLine & "'", "Read Matrix From File", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Return False
                End If
            Next i
        Catch ex As Exception
            ' The +2 adds one for the title line and one for one-based numbering. It counts lines
            ' after blank lines have been removed, so it can differ from the file.
            MessageBox.Show("There was an error reading the distance file." & ControlChars.CrLf & ControlChars.CrLf & "The error occured at line " & (i + 2).ToString & "." & ControlChars.CrLf & ControlChars.CrLf & "The text at that line is : '" & strData(i + 1) & "'" & ControlChars.CrLf & ControlChars.CrLf & "Windows has described the problem as: " & Err.Description, "Read Distance Matrix", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End Try


        Return True
    End Function


End Class
