' Tests share RandomNumbers.objRandom and the open-forms list, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the tests: temporary input files, and running code that may show a
''' MessageBox, which blocks a headless run until it is closed.
''' </summary>
Public Module TestFiles

    Public Function TempFile(ByVal text As String) As String
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, text)
        Return path
    End Function

    ''' <summary>
    ''' Runs f while a timer closes every open form (the message boxes), and returns f's result
    ''' and the number of messages that were closed.
    ''' </summary>
    Public Function WithMessagesClosed(Of T)(ByVal f As Func(Of T), Optional ByRef nClosed As Integer = 0) As T
        Dim closed As Integer = 0
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       frm.Close()
                                       closed += 1
                                   Next
                               End Sub
        timer.Start()
        Try
            Return f()
        Finally
            timer.Stop()
            timer.Dispose()
            nClosed = closed
        End Try
    End Function

End Module
