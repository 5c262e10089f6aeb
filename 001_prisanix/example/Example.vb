''' <summary>
''' Reads the GENEPOP file named on the command line, prints the pairwise Weir and Cockerham theta
''' matrix and the neighbour-joining tree of those distances.
''' </summary>
Module Example

    Sub Main(ByVal args() As String)
        Dim objData As New CGenotypesInSamples
        If Not objData.ReadGENEPOPFile(args(0)) Then
            Console.WriteLine("Could not read " & args(0))
            Exit Sub
        End If
        Console.WriteLine(objData.ThetaWCPairwiseToString())

        Dim objTree As New UnrootedTree
        objTree.UseDataFromArrays(objData.PopIDs, objData.ThetaWCPairwise())
        objTree.MakeTreeNJ()
        Console.WriteLine(objTree.ObsVsFittedDistances_ToString())
    End Sub

End Module
