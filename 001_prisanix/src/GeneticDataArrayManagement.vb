''' <summary>
''' Tallies allele observations into arrays the caller owns, either per population and locus or per
''' locus for one sample set. Each call searches the allele IDs already seen at the locus and
''' appends the ID if it is new. It widens the shared allele dimension when a locus passes the
''' current maximum, then adds one to the allele count and to the sample size.
''' </summary>
Public Module GeneticDataArrayManagement

    Public Sub AddAlleleToArrays(ByVal pop As Integer, ByVal locus As Integer, ByVal strID As String, ByVal mmNLoci As Integer, ByVal mmNPops As Integer, _
        ByRef mmNAlleles() As Integer, ByRef mmAlleleIDs(,) As String, ByRef mmMaxNAlleles As Integer, ByRef mmAlleleCounts(,,) As Integer, ByRef mmSampleSizes(,) As Integer)

        Dim Allele As Integer
        Dim found As Boolean = False

        For Index As Integer = 0 To mmNAlleles(locus) - 1
            If mmAlleleIDs(locus, Index) = strID Then
                found = True
                Allele = Index
                Exit For
            End If
        Next
        If found = False Then
            mmNAlleles(locus) += 1

            ' ReDim Preserve can only resize the last dimension, which is why alleles are stored
            ' last. That dimension is shared by all loci. For example, if locus 2 holds "120" and
            ' "124" and the maximum is 2, adding "128" gives every locus three allele slots.
            If mmNAlleles(locus) > mmMaxNAlleles Then
                mmMaxNAlleles = mmNAlleles(locus)
                ReDim Preserve mmAlleleIDs(mmNLoci - 1, mmMaxNAlleles - 1)
                ReDim Preserve mmAlleleCounts(mmNPops - 1, mmNLoci - 1, mmMaxNAlleles - 1)
            End If

            mmAlleleIDs(locus, mmNAlleles(locus) - 1) = strID
            mmAlleleCounts(pop, locus, mmNAlleles(locus) - 1) += 1
        End If
        If found = True Then
            mmAlleleCounts(pop, locus, Allele) += 1
        End If

        mmSampleSizes(pop, locus) += 1

    End Sub
    Public Function AddAlleleToArrays_SingleSample(ByVal locus As Integer, ByVal strID As String, ByVal mmNLoci As Integer, _
        ByRef mmNAlleles() As Integer, ByRef mmAlleleIDs(,) As String, ByRef mmMaxNAlleles As Integer, ByRef mmAlleleCounts(,) As Integer, ByRef mmSampleSizes() As Integer) As Integer

        'Return value is the number order of the allele for the locus that was input.  If the input string is a missing-data code ("?", "00" or "000")
        'then -1 is returned.
        If strID = "?" Then Return -1
        ' Missing-data codes return before any array is touched, so they add no allele and no
        ' sample. AddAlleleToArrays has no such check.
        If strID = "00" Then Return -1
        If strID = "000" Then Return -1

        Dim Allele As Integer
        Dim found As Boolean = False

        For alindex As Integer = 0 To mmNAlleles(locus) - 1
            If mmAlleleIDs(locus, alindex) = strID Then
                found = True
                Allele = alindex
                Exit For
            End If
        Next
        If found = False Then
            mmNAlleles(locus) += 1

            ' A new allele takes the last slot, so the caller receives the same index that later
            ' calls will find by searching.
            Allele = mmNAlleles(locus) - 1

            If mmNAlleles(locus) > mmMaxNAlleles Then
                mmMaxNAlleles = mmNAlleles(locus)
                ReDim Preserve mmAlleleIDs(mmNLoci - 1, mmMaxNAlleles - 1)
                ReDim Preserve mmAlleleCounts(mmNLoci - 1, mmMaxNAlleles - 1)
            End If

            mmAlleleIDs(locus, mmNAlleles(locus) - 1) = strID
            mmAlleleCounts(locus, mmNAlleles(locus) - 1) += 1
        End If
        If found = True Then
            mmAlleleCounts(locus, Allele) += 1
        End If

        mmSampleSizes(locus) += 1

        Return Allele
    End Function

End Module
