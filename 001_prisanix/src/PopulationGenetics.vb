Public Module PopulationGenetics
    ''' <summary>
    ''' w and x are the latent alleles, u and v the observed ones. k must exceed 1, because epsilon
    ''' divides by k - 1.
    ''' </summary>
    Function PObsGenotypeFromLatent_Wang(ByVal w As Integer, ByVal x As Integer, ByVal u As Integer, ByVal v As Integer, ByVal k As Integer, ByVal e1 As Double, ByVal e2 As Double) As Double
        'This function calculates the probability of obtaining an observed genotype ab for the 'Wang' error model, given a latent genotype xy.

        'e1 = allelic dropout (or failure to amplify)
        'e2 = genotyping error
        'Only works for monomorphic error structures (K total size of stutter error)

        Dim mm As Integer 'whether the observed genotype is monomorphic

        ' Sorting each pair makes allele order irrelevant. The swaps stay local because the
        ' arguments are ByVal.
        If w > x Then SwapIntegers(w, x)
        If u > v Then SwapIntegers(u, v)

        If u = v Then mm = 1 Else mm = 0

        ' For example, e1 = 0.25 gives 0.2.
        Dim Lambda As Double = e1 / (1 + e1)
        ' For example, e2 = 0.03 and k = 4 give 0.01.
        Dim epsilon As Double = e2 / (k - 1)

        If w <> x Then 'the latent genotype is heterozygous.
            If u = w And v = x Then 'The observed genotype is also heterozygous, and with the same alleles
                PObsGenotypeFromLatent_Wang = (1 - e2) ^ 2 + epsilon ^ 2 - 2 * Lambda * (1 - e2 - epsilon) ^ 2
            ElseIf (u = v And u = w) Or (u = v And u = x) Then 'the observed genotype is monomorphic.
                PObsGenotypeFromLatent_Wang = epsilon * (1 - e2) + Lambda * (1 - e2 - epsilon) ^ 2
            ElseIf u <> w And u <> x And v <> w And v <> x Then
                ' No allele is shared. An observed heterozygote gets 2 * epsilon ^ 2 and an
                ' observed homozygote gets epsilon ^ 2.
                PObsGenotypeFromLatent_Wang = (2 - mm) * epsilon ^ 2
            Else
                PObsGenotypeFromLatent_Wang = epsilon * (1 - e2 + epsilon)
                If PObsGenotypeFromLatent_Wang < 0 Then Err.Raise(9999)
            End If
        Else 'w = x-the latent genotype is homozygous
            If w = x Then 'if the latent genotype is homozygous.
                If u = v And u = w Then 'the observed genotype is the same homozygote.
                    PObsGenotypeFromLatent_Wang = (1 - e2) ^ 2
                ElseIf (u = w And v <> w) Or (v = w And u <> w) Then
                    PObsGenotypeFromLatent_Wang = 2 * epsilon * (1 - e2)
                ElseIf (u <> w And v <> w) Then
                    PObsGenotypeFromLatent_Wang = (2 - mm) * epsilon ^ 2
                Else
                    Err.Raise(9999)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' freqs is overwritten with sampled counts divided by n, so n must be at least 1. For example,
    ''' 4 draws landing 2, 1, 1 give 0.5, 0.25, 0.25.
    ''' </summary>
    Sub GeneticDrift(ByRef freqs() As Double, ByVal n As Integer)
        'Calculate frequencies with genetic drift.
        Dim nA As Integer 'number of alleles
        Dim i, r As Integer
        Dim pperi() As Double
        nA = freqs.GetUpperBound(0) + 1
        ReDim pperi(nA - 1)
        For i = 1 To n 'i = individual
            r = RandomNumberDistribution(freqs)
            pperi(r) = pperi(r) + 1
        Next
        For i = 0 To nA - 1
            freqs(i) = pperi(i) / n
        Next i
    End Sub

    ''' <summary>
    ''' Any allele equal to -1 returns -1. A Method or case not listed returns 0.
    ''' </summary>
    Function PAllelesShared(ByVal Method As Integer, ByVal a1 As Integer, ByVal a2 As Integer, ByVal a3 As Integer, ByVal a4 As Integer) As Double
        'Calculates the probability that 2 genotypes share 1 allele(method = 1), 2 alleles (method = 2) or
        'the probability that one genotype shares 1 allele with another (method = 3), given allele
        'frequencies.
        If a1 = -1 Then Return -1
        If a2 = -1 Then Return -1
        If a3 = -1 Then Return -1
        If a4 = -1 Then Return -1

        Dim gcase As Integer
        Dim h1 As Double = -1
        Dim h2 As Double = -1
        Dim h3 As Double = -1
        Dim h4 As Double = -1

        gcase = RelatednessCalculations.GenotypeCase(a1, a2, a3, a4, h1,
        h2, h3, h4)

        If Method = 1 Then
            Select Case gcase
                Case 1
                    Return 1
                Case 2
                    Return 0
                Case 3
                    Return 1 / 2
                Case 4
                    Return 0
                Case 5
                    Return 1
                Case 6
                    Return 1 / 2
                Case 7
                    Return 0
            End Select
        End If
        If Method = 2 Then
            Select Case gcase
                Case 1
                    Return 1
                Case 2
                    Return 0
                Case 3
                    Return 3 / 4
                Case 4
                    Return 0
                Case 5
                    Return 1
                Case 6
                    Return 1 / 2
                Case 7
                    Return 0
            End Select
        End If
        If Method = 3 Then
            Select Case gcase
                Case 1
                    Return 1
                Case 2
                    Return 0
                Case 3
                    Return 1 / 2
                Case 4
                    Return 0
                Case 5
                    Return 1 / 2
                Case 6
                    Return 1 / 4
                Case 7
                    Return 0
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns 2 for the same unordered pair, 0 when no allele matches, and 1 otherwise. For
    ''' example, (1,1) against (1,2) gives 1.
    ''' </summary>
    Function NAllelesSharedBetweenGenotypes(ByVal a1 As Integer, ByVal a2 As Integer, ByVal a3 As Integer, ByVal a4 As Integer) As Integer
        If a1 = a3 AndAlso a2 = a4 Then Return 2
        If a1 = a4 AndAlso a2 = a3 Then Return 2
        If a1 <> a3 AndAlso a1 <> a4 AndAlso a2 <> a3 AndAlso a2 <> a4 Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' Always equals 2 minus NAllelesSharedBetweenGenotypes for the same arguments.
    ''' </summary>
    Function NMismatchesBetweenGenotypes(ByVal a1 As Integer, ByVal a2 As Integer, ByVal a3 As Integer, ByVal a4 As Integer) As Integer
        'Counts the alleles that do not match between two genotypes.

        If a1 = a3 AndAlso a2 = a4 Then Return 0
        If a1 = a4 AndAlso a2 = a3 Then Return 0
        If a1 <> a3 AndAlso a1 <> a4 AndAlso a2 <> a3 AndAlso a2 <> a4 Then Return 2
        Return 1
    End Function
End Module
