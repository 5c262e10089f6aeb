''' <summary>
''' Provides text-file helpers for the program. They read a whole file, or its lines into a string
''' array, pick file names through Windows open and save dialogs, and create, empty or append to
''' text files. Each line-array reader scans the file twice: once to count lines and size the array,
''' then again to fill it. Files_RemoveBlankLinesFromArray can then compact the result. The desktop
''' log helpers empty a log through Files_MakeTextFile and append to it through Files_WriteToFile.
''' </summary>
Public Module FileProcedures

    ''' <summary>
    ''' On a missing path it shows a message box, returns False and leaves strText unchanged, so
    ''' callers must check the result before using the text.
    ''' </summary>
    Public Function Files_GetTextOfFile(ByVal strPath As String, ByRef strText As String) As Boolean
        If System.IO.File.Exists(strPath) Then
            Dim sr As New System.IO.StreamReader(strPath)
            strText = sr.ReadToEnd()
            sr.Close()
            Return True
        Else
            MsgBox(strPath & " does not exist.")
            Return False
        End If
    End Function
    Public Sub ClearDesktopLog()
        Files_MakeTextFile("C:\Documents and Settings\labuser\Desktop\log.txt")
    End Sub
    Public Sub WriteToDesktopLog(ByVal strOut As String)
        Files_WriteToFile("C:\Documents and Settings\labuser\Desktop\log.txt", strOut)
    End Sub
    Public Sub ClearDesktopLog2()
        Files_MakeTextFile("C:\Documents and Settings\labuser\Desktop\log2.txt")
    End Sub
    Public Sub WriteToDesktopLog2(ByVal strOut As String)
        Files_WriteToFile("C:\Documents and Settings\labuser\Desktop\log2.txt", strOut)
    End Sub
    Public Function Files_GetFileNameToSaveAs(ByVal strFilter As String, Optional ByVal strTitle As String = "") As String
        Dim sfdFileToSave As New System.Windows.Forms.SaveFileDialog
        With sfdFileToSave
            .Filter = strFilter
            .Title = strTitle
            .OverwritePrompt = True
            .ShowDialog()
        End With
        ' An existing file with the chosen name is deleted after the overwrite prompt, so the
        ' caller always starts a new file. A cancelled dialog leaves FileName empty, so nothing is
        ' deleted and an empty string is returned.
        If System.IO.File.Exists(sfdFileToSave.FileName) Then
            System.IO.File.Delete(sfdFileToSave.FileName)
        End If
        Return sfdFileToSave.FileName
    End Function
    Public Sub Files_MakeTextFile(ByVal strPath As String)
        If strPath = Nothing Then Return
        If strPath = "" Then Return

        If System.IO.File.Exists(strPath) Then
            System.IO.File.Delete(strPath)
        End If

        ' CreateNew throws if the file already exists, which is why the delete above must come
        ' first. The result is always a zero-length file.
        Dim fs As System.IO.FileStream = System.IO.File.Open(strPath, System.IO.FileMode.CreateNew)
        fs.Close()
        fs.Dispose()
    End Sub
    Public Function Files_WriteToFile(ByVal strPath As String, ByVal strOutput As String) As Boolean
        If strPath = "" Then Return False
        If strPath = Nothing Then Return False
        Try
            ' The True argument opens the file for appending, so text builds up across calls.
            ' ASCII encoding replaces non-ASCII characters. Any exception, such as a bad path or a
            ' locked file, returns False instead of propagating.
            Using sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(strPath, True, System.Text.Encoding.ASCII)
                sw.Write(strOutput)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function
    Public Sub Files_ReadArrayFromTextFileSelectedByUser(ByVal strFilter As String, ByRef strFileName As String, ByRef FileArray() As String, Optional ByRef blnFileOpened As Boolean = False)
        blnFileOpened = False
        Dim OpenFileDialog1 As New System.Windows.Forms.OpenFileDialog
        With OpenFileDialog1
            .Filter = strFilter
            .AddExtension = True
            .CheckFileExists = True
            .ShowDialog()
        End With
        strFileName = OpenFileDialog1.FileName
        If strFileName = "" Then Exit Sub

        Dim sr As System.IO.StreamReader
        sr = New System.IO.StreamReader(strFileName)

        Dim i As Integer
        Dim Count As Integer
        ' This first pass only counts lines so the array can be sized. The Do loop runs at least
        ' once, so an empty file counts as one line. A file holding "a", a line break, then "b"
        ' counts 2, with or without a final line break.
        Do
            sr.ReadLine()
            Count += 1
        Loop While sr.Peek <> -1
        sr.Close()
        ReDim FileArray(Count - 1)

        sr = New System.IO.StreamReader(strFileName)
        Do
            FileArray(i) = If(sr.ReadLine, "").Trim(ControlChars.Tab, " ", ControlChars.Lf, ControlChars.Cr)
            i += 1
        Loop While sr.Peek <> -1
        sr.Close()
        sr = Nothing


        If strFileName <> "" AndAlso FileArray.Length > 0 Then blnFileOpened = True
    End Sub
    Public Function Files_ReadArrayFromFilePath(ByVal strPath As String, ByRef FileArray() As String) As Boolean
        Dim sr As New System.IO.StreamReader(strPath)

        Dim i As Integer
        Dim Count As Integer
        Do
            sr.ReadLine()
            Count += 1
        Loop While sr.Peek <> -1
        sr.Close()
        ReDim FileArray(Count - 1)

        sr = New System.IO.StreamReader(strPath)
        Do
            ' Only tabs and spaces are trimmed here, unlike the dialog-based reader. An empty file
            ' gives one empty line.
            FileArray(i) = If(sr.ReadLine, "").Trim(ControlChars.Tab, " ")
            i += 1
        Loop While sr.Peek <> -1
        sr.Close()
        sr = Nothing

        Return True
    End Function
    Public Sub Files_RemoveBlankLinesFromArray(ByRef FileArray() As String)
        Dim Count As Integer
        ' Moves non-empty entries to the front in their original order. The write index Count - 1
        ' never passes i, so no entry is overwritten before it is read. If every entry is blank,
        ' Count stays 0 and the array becomes zero-length.
        For i As Integer = 0 To FileArray.Length - 1
            If FileArray(i) <> "" Then
                Count += 1
                FileArray(Count - 1) = FileArray(i)
            End If
        Next
        ReDim Preserve FileArray(Count - 1)
    End Sub
    Public Function Files_GetFileNameToOpen(ByVal strFilter As String, Optional ByVal strTitle As String = "") As String
        Dim ofA As New System.Windows.Forms.OpenFileDialog
        With ofA
            .Filter = strFilter
            .Title = strTitle
            .ShowDialog()
        End With
        Return ofA.FileName
    End Function

End Module
