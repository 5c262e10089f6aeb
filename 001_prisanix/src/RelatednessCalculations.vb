Imports System
Imports System.Math
Imports Microsoft.VisualBasic
''' <summary>
''' One-locus genotype routines. Each call takes four alleles, where the first pair belongs to one
''' individual and the second pair to the other. In the functions that check for it, -1 marks
''' missing data.
''' </summary>
Public Module RelatednessCalculations

    'PARENTAGE CALCULATIONS

    '******************************************************************************************************
    'Liklihood Calculations for Parentage
    '******************************************************************************************************
    Public Function ParentagePairPossible(ByVal Parent1 As Integer, ByVal Parent2 As Integer, ByVal Offspring1 As Integer, ByVal Offspring2 As Integer) As Boolean
        'RETURNS: (Boolean) if parentage is compatable with inheritance patterns
        '             the allelic types must be in {0,1,2,-1}. -1 indicates missing data
        '             Note. this is now a one locus method. Therefore, we should use the geno
        '             type value rather than the allele value. 10-05-04

        'if data is missing at one level, then return true
        'this may have to be subsequently adjusted to return a positive prob
        If Parent1 = -1 Then Return True
        If Parent2 = -1 Then Return True
        If Offspring1 = -1 Then Return True
        If Offspring2 = -1 Then Return True

        'if the parent and offspring have common alleles, then parentage is possible.
        If Parent1 = Offspring1 Then Return True
        If Parent1 = Offspring2 Then Return True
        If Parent2 = Offspring1 Then Return True
        If Parent2 = Offspring2 Then Return True

        ' Only a parent and offspring with no allele in common are excluded: parent (1,2) with
        ' offspring (3,4) gives False, and with (2,3) gives True.
        Return False

    End Function

    '******************************************************************************************************
    Public Function ParentageTripletPossible(ByVal mother1 As Integer, ByVal mother2 As Integer, _
    ByVal offspring1 As Integer, ByVal offspring2 As Integer, ByVal dad1 As Integer, ByVal dad2 As Integer) As Boolean
        'RETURNS: (Boolean) if parentage is compatable with inheritance patterns

        '             The allele types must be in (0,1,2,-1)
        ' if data is missing, then return true

        If offspring1 = -1 Or offspring2 = -1 Then
            ' The argument order is mother, offspring, dad; swapping the last two pairs changes
            ' which individual is tested as a parent.
            Return True
        End If

        'If the mother is unknown, then return the parentge likelihood of the known dad
        If (mother1 = -1 Or mother2 = -1) Then
            ' When both parents are missing this branch still returns True, because
            ' ParentagePairPossible accepts a missing dad allele.
            Return ParentagePairPossible(dad1, dad2, offspring1, offspring2)
        End If

        'If the father is unknown, then return the parentge likelihood of the known mother
        If (dad1 = -1 Or dad2 = -1) Then
            Return ParentagePairPossible(mother1, mother2, offspring1, offspring2)
        End If

        'If we have made it this far, then the trio is wholely informative
        If offspring1 = mother1 And offspring2 = dad2 Then Return True
        If offspring1 = mother1 And offspring2 = dad1 Then Return True
        If offspring1 = mother2 And offspring2 = dad2 Then Return True
        If offspring1 = mother2 And offspring2 = dad1 Then Return True
        If offspring1 = dad1 And offspring2 = mother2 Then Return True
        If offspring1 = dad1 And offspring2 = mother1 Then Return True
        If offspring1 = dad2 And offspring2 = mother2 Then Return True
        If offspring1 = dad2 And offspring2 = mother1 Then Return True
        Return False

    End Function

    '******************************************************************************************************
    Public Function AlleleShared(ByVal a1 As Object, ByVal a2 As Object, ByVal b1 As Object, ByVal b2 As Object) As Integer
        'RETURNS: (Integer) 

        '     This function returns the single allele that is shared between
        '     individual 1 with alleles (a1,a2) and individual 2 with alleles (b1,b2)
        '     The pair (a1,a2) are shared by the same parent and
        '     the pair (b1,b2) are shared by the same parent
        '     THIS FUNCTION ASSUMES THAT ONLY A SINGLE ALLELE IS SHARED
        '     If no alleles are shared, then return a 0

        If (a1 = b1) Then Return CInt(a1)
        ' Checks run in order and the first match wins, so when a1 is shared its value is returned
        ' even if a2 is shared too. If nothing matches, the function falls through and returns the
        ' Integer default of 0.
        If (a1 = b2) Then Return CInt(b2)
        If (a2 = b1) Then Return CInt(a2)
        If (a2 = b2) Then Return CInt(a2)

    End Function

    '******************************************************************************************************
    Public Function LODParentage(ByVal j1 As Integer, ByVal j2 As Integer, ByVal p1 As Integer, _
    ByVal p2 As Integer, ByVal j1_freq As Double, ByVal j2_freq As Double, ByVal p1_freq As Double, ByVal p2_freq As Double) As Double
        'RETURNS: (Double) log10 ratio of parentage versus not parentage 

        ' Note: All alleles should be identified in the set {1,2,3,4} where
        ' 1 and 2 correspond to alleles of offspring
        ' 3 and 4 correspond to alleles of candidate parent
        ' The allele frequencies of the candidate parent and offspring should be 
        ' listed in the order of the allele labels. Thus, the allele frequency should
        ' be provided for all 4 alleles, to maintain proper ordering of frequencies
        ' when using this function.
        ' If the frequency of the reported allele in not present within the samples in which 
        ' the allele frequencies have been estimated, then the frequency is set as 0.
        ' To inhibit this partciular allele from counting against parentage, it is suggested
        ' that we set the frequency of these alleles using 1-sum(other frequencies)
        ' This occurs first in the genotype case where the reported genotypes are all 
        ' not estimated in our allele frequency sample
        Return Log10(ProbGenotypesInRelatives("PARENTOFFSPRING", j1, j2, p1, p2, j1_freq, j2_freq, p1_freq, p2_freq) _
        / ProbGenotypesInRelatives("UNRELATED", j1, j2, p1, p2, j1_freq, j2_freq, p1_freq, p2_freq))

    End Function

    '******************************************************************************************************
    Public Function LikelihoodDeltaOneLocus_NoInbreeding(ByRef delta As Double(), ByVal a1 As Integer, _
    ByVal a2 As Integer, ByVal a3 As Integer, ByVal a4 As Integer, _
    ByVal f1 As Double, ByVal f2 As Double, ByVal f3 As Double, ByVal _
    f4 As Double, Optional ByVal fn As Double = 0) As Double
        'RETURNS: Double value of the liklihood of the marglial probabilities for a relationship and the allelic types reported

        'If any allelic types are reported as unknown, then return 1
        If a1 = -1 Then Return 1
        ' A missing allele returns 1, which leaves a product of per-locus likelihoods unchanged.
        If a2 = -1 Then Return 1
        If a3 = -1 Then Return 1
        If a4 = -1 Then Return 1

        ' GenotypeCase takes its arguments ByRef and reorders a1..a4 with f1..f4 in step, so every
        ' f read below sits at a fixed position for its case. The parameters here are ByVal, so
        ' the caller's values stay as passed.
        Dim GenoCase As Integer

        ' Possible Genotype Cases
        ' 1) a1a1:a1a1
        ' 2) a1a1:a2a2
        ' 3) a1a1:a1a2
        ' 4) a1a1:a2a3
        ' 5) a1a2:a1a2
        ' 6) a1a2:a1a3
        ' 7) a1a2:a3a4
        ' 1,2,5,7 are invariant to observing the first or second allele first

        'set the genotype case
        GenoCase = GenotypeCase(a1, a2, a3, a4, f1, f2, f3, f4)

        'Identify the relevant paramaters in each case and then return the equasion
        Dim p_z2 As Double
        Dim p_z1 As Double
        Dim p_z0 As Double

        Dim f As Double 'f is the frequency of the allele that is shared by both individuals
        'if we are dealing with allelic frequecies, then these arise from other relatives, not the population freqs themselves
        'if we are dealing with allelic population frequencies, then fn is 0 by default. 

        Dim g As Double 'allelic frequency of the non common allele between the two individuals

        If GenoCase = 1 Then
            f = f1
            ' In cases 1 to 4 only fn = 0 and fn > 0 are handled; a negative fn matches neither
            ' branch, so all three p values stay 0 and the result is 0. Cases 5 to 7 never read
            ' fn.
            If fn = 0 Then 'there is no inbreeding
                p_z2 = f ^ 4
                p_z1 = f ^ 3
                p_z0 = f ^ 2
            ElseIf fn > 0 Then 'there is inbreeding
                p_z2 = f ^ 4
                p_z2 += 2 * f ^ 3 * fn
                p_z2 += 2 * f ^ 3 * fn
                p_z2 += 4 * f ^ 2 * fn ^ 2

                p_z1 = f ^ 3
                p_z1 += f ^ 2 * fn
                p_z1 += f ^ 2 * fn
                p_z1 += f * fn * (f + fn)

                p_z0 = f ^ 2
                p_z0 += 2 * f * fn
            End If
        ElseIf GenoCase = 2 Then
            f = f1
            ' In case 2 both individuals are homozygous, so f1 and f3 cover each individual's only
            ' allele.
            g = f3
            If fn = 0 Then 'if there is no inbreeding
                p_z2 = f ^ 2 * g ^ 2
                p_z1 = 0
                p_z0 = 0
            ElseIf fn > 0 Then 'if there is inbreeding
                p_z2 = f ^ 2 * g ^ 2
                p_z2 += 2 * f ^ 2 * g * fn
                p_z2 += 2 * f * g ^ 2 * fn
                p_z2 += 4 * f * g * fn ^ 2

                p_z1 = f * g * fn
                p_z0 = 0
            End If
        ElseIf GenoCase = 3 Then
            f = f1
            ' GenotypeCase leaves the shared allele at a3 in case 3, so f4 is the heterozygote's
            ' other allele.
            g = f4
            If fn = 0 Then 'if there is no inbreeding
                p_z2 = 2 * f ^ 3 * g
                p_z1 = f ^ 2 * g
                p_z0 = 0
            ElseIf fn > 0 Then 'if there is inbreeding in the population
                p_z2 = 2 * f ^ 3 * g
                p_z2 += 4 * f ^ 2 * g * fn

                p_z1 = f ^ 2 * g
                p_z1 += f * g * fn

                p_z0 = 0
            End If
        ElseIf GenoCase = 4 Then
            f = f1
            ' Individual 1 is the homozygote here, so f3 and f4 are the two alleles it lacks.
            g = f3
            Dim h As Double
            h = f4
            If fn = 0 Then 'if we are not dealing with inbreeding
                p_z2 = 2 * f ^ 2 * g * h
                p_z1 = 0
                p_z0 = 0
            ElseIf fn > 0 Then 'if there is inbreeding
                p_z2 = 2 * f ^ 2 * g * h
                p_z2 += 4 * f * g * h * fn
                p_z1 = 0
                p_z0 = 0
            End If
        ElseIf GenoCase = 5 Then
            f = f1
            g = f2
            p_z2 = 4 * f ^ 2 * g ^ 2
            p_z1 = f * g * (f + g)
            p_z0 = 2 * f * g
        ElseIf GenoCase = 6 Then
            f = f1
            ' In case 6 GenotypeCase leaves the shared allele at a1 = a3, so f1 is shared, f2 and
            ' f4 are the unshared alleles, and f3 repeats f1's allele.
            g = f2
            Dim h As Double
            h = f4
            p_z2 = 4 * f ^ 2 * g * h
            p_z1 = f * g * h
            p_z0 = 0
        ElseIf GenoCase = 7 Then
            f = f1
            g = f2
            Dim h As Double
            h = f3
            Dim k As Double
            k = f4
            p_z2 = 4 * f * g * h * k
            p_z1 = 0
            p_z0 = 0
        Else
            'undefined case, so raise an error
            Err.Raise(9999)
        End If

        'return the liklihood value
        Return (delta(0) * p_z2 + delta(1) * p_z1 + (1 - delta(0) - delta(1)) * p_z0)

    End Function

    '******************************************************************************************************
    Public Function ProbGenotypesInRelatives(ByVal strRelationship As String, ByVal a1 As Integer, _
    ByVal a2 As Integer, ByVal a3 As Integer, ByVal a4 As Integer, _
    ByVal f1 As Double, ByVal f2 As Double, ByVal f3 As Double, ByVal _
    f4 As Double, Optional ByVal fn As Double = 0) As Double
        'RETURNS: The probability of observing the allelic types reported assuming a particular relationship to the target individual

        'if we have a fixed number of individuals, then we can put these at the
        'head of the function. However, if we choose to extend from 2 to 5
        'individuals, then we should make this more extensible

        'set the delta values  associated with the specific relationship at hand
        Dim delta(2) As Double

        ' Each triple sums to 1. Synonyms carry identical values, and any other string raises
        ' error 9999 before the likelihood is computed.
        Select Case strRelationship
            'kin identical
            Case "TWIN"
                delta(0) = 0
                delta(1) = 0
                delta(2) = 1
            Case "SELF"
                delta(0) = 0
                delta(1) = 0
                delta(2) = 1

                'parent offspring
            Case "PARENTOFFSPRING"
                delta(0) = 0
                delta(1) = 1
                delta(2) = 0
            Case "MOTHEROFFSPRING"
                delta(0) = 0
                delta(1) = 1
                delta(2) = 0
            Case "FATHEROFFSPRING"
                delta(0) = 0
                delta(1) = 1
                delta(2) = 0

                'Full sibs
            Case "FULLSIBS"
                ' Full sibs put 1/2 on the middle weight and 1/4 on each end; after the call the
                ' weight on p_z0 is 1 - 1/4 - 1/2 = 1/4.
                delta(0) = 1 / 4
                delta(1) = 1 / 2
                delta(2) = 1 / 4
            Case "FULLSIBLINGS"
                delta(0) = 1 / 4
                delta(1) = 1 / 2
                delta(2) = 1 / 4

                'Half sibs
            Case "HALFSIBS"
                delta(0) = 1 / 2
                delta(1) = 1 / 2
                delta(2) = 0
            Case "HALFSIBLINGS"
                delta(0) = 1 / 2
                delta(1) = 1 / 2
                delta(2) = 0
            Case "MATERNALHALFSIBS"
                delta(0) = 1 / 2
                delta(1) = 1 / 2
                delta(2) = 0
            Case "PATERNALHALFSIBS"
                delta(0) = 1 / 2
                delta(1) = 1 / 2
                delta(2) = 0

                'unrelated
            Case "UNRELATED"
                delta(0) = 1
                delta(1) = 0
                delta(2) = 0

                'first cousin
            Case "FIRSTCOUSIN"
                delta(0) = 3 / 4
                delta(1) = 1 / 4
                delta(2) = 0

            Case Else
                'throw an error if fall through occurs
                Err.Raise(9999)

        End Select

        'Now that we have selected the delta values associated with the relationship at hand
        'we call the main liklihood calculation function for the marglial probabilites of the alleles
        'assuming the relationship in question and return the value of the function
        ProbGenotypesInRelatives = LikelihoodDeltaOneLocus_NoInbreeding(delta, a1, a2, a3, a4, f1, f2, f3, f4, fn)

    End Function

    '******************************************************************************************************
    Public Function GenotypeCase(ByRef a1 As Integer, ByRef a2 As Integer, ByRef a3 As Integer, _
    ByRef a4 As Integer, Optional ByRef f1 As Double = -1, Optional ByRef f2 As Double = -1, _
    Optional ByRef f3 As Double = -1, Optional ByRef f4 As Double = -1) As Integer
        'RETURNS: (integer) providing the genotype case of the two individuals based on J.Hered.2004
        'assumes that individual one has alleles a1, a2 while individual two has alleles a3 and a4
        'genotype cases are as follows:
        '
        ' 1. aa^aa:aa^aa
        ' 2. aa^aa:bb^bb
        ' 3. aa^aa:aa^bb
        ' 4. aa^aa:bb^cc
        ' 5. ab^ab:ab^ab
        ' 6. ab^ac:ab^ac
        ' 7. ab^cd:ab^cd

        'REF: The Likelihood of Relationship, J.Hered.2004

        'put the alleles of each individual in proper sorted order, if required
        'use bubble sort with a max of 1 swap

        'Put alleles with lower order allele first
        If a1 > a2 Then
            ' Each individual's alleles end up ascending, with frequencies swapped alongside. The
            ' optional frequencies default to -1 for callers that need only the case number.
            ' Because these parameters are ByRef, the caller's variables are reordered too.
            SwapIntegers(a1, a2)
            SwapDoubles(f1, f2)
        End If

        'Put lower order alleles of individual 2 first
        If a3 > a4 Then
            SwapIntegers(a3, a4)
            SwapDoubles(f3, f4)
        End If

        'Search for non distinct alleles
        Dim A1EqualsA2 As Boolean = False
        Dim A1NotEqualsA2 As Boolean = False
        If a1 = a2 Then
            A1EqualsA2 = True
        Else
            A1NotEqualsA2 = True
        End If

        Dim A3NotEqualsA4 As Boolean = False
        Dim A3EqualsA4 As Boolean = False
        If a3 = a4 Then
            A3EqualsA4 = True
        Else
            A3NotEqualsA4 = True
        End If

        'if individual 1 is a heterozygote and individual 2 is a homozygote, then swap
        'the two individuals so that the homozygote is always listed first
        If A1NotEqualsA2 And A3EqualsA4 Then
            ' The flags are rewritten because the individuals change places; the homozygote is now
            ' always individual 1.
            A1EqualsA2 = True
            A1NotEqualsA2 = False
            A3EqualsA4 = False
            A3NotEqualsA4 = True
            SwapIntegers(a1, a3)
            SwapIntegers(a2, a4)
            SwapDoubles(f1, f3)
            SwapDoubles(f2, f4)
        End If

        'if both individauls are homozygotes, then only need to know the a1,a3 relationship
        If A1EqualsA2 And A3EqualsA4 Then
            ' With two homozygotes, comparing a1 with a3 is enough.
            If a1 = a3 Then
                Return 1
            End If
            Return 2
        End If

        'if individual 1 is a homozygote and individual 2 is not, then the only thing we need to know
        'is the relationship between a1 and a3 and also a4
        If A1EqualsA2 And A3NotEqualsA4 Then

            If (a1 = a3) Then Return 3

            ' The swap leaves a1 = a3 in every case 3 result, so callers can read f4 as the
            ' unshared allele.
            If (a1 = a4) Then
                'swap alleles 3 and 4 such that a1=a3, and f1=f3
                SwapIntegers(a3, a4)
                SwapDoubles(f3, f4)
                Return 3
            End If

            'no alleles are shared between the homozygote and the heterozygote
            If (a1 <> a3 And a1 <> a4) Then Return 4
        End If

        'an individual can only be a het, or a homo, no missing pieces exist
        If A1NotEqualsA2 And A3NotEqualsA4 Then
            'if both individals are heterozygotes then we need to fully define the partitions
            'recall no inbreeding makes a1 != a2 and a3 != 4.

            'if the heterozygotes are identical, then return value of 5
            If (a1 = a3 And a2 = a4) Then Return 5
            ' For case 5 the swap makes a3 = a1 and a4 = a2, with f3 and f4 moved to match.
            If (a1 = a4 And a2 = a3) Then
                SwapIntegers(a3, a4)
                SwapDoubles(f3, f4)
                Return 5
            End If

            'if the heterozygotes share alleles then check for cases
            If (a1 = a3 And a2 <> a4) Then Return 6
            ' Every case 6 branch below ends with the shared allele at a1 = a3, leaving a2 and a4
            ' as the unshared alleles. Example: (1,2),(2,3) hits the a2 = a3 branch and becomes
            ' (2,1),(2,3).
            If (a1 = a4 And a2 <> a3) Then
                SwapIntegers(a3, a4)
                SwapDoubles(f3, f4)
                Return 6
            End If
            If (a2 = a4 And a1 <> a3) Then
                SwapIntegers(a1, a2)
                SwapIntegers(a3, a4)
                SwapDoubles(f1, f2)
                SwapDoubles(f3, f4)
                Return 6
            End If
            If (a2 = a3 And a1 <> a4) Then
                SwapIntegers(a1, a2)
                SwapDoubles(f1, f2)
                Return 6
            End If

            'if the heterozygotes share no alleles
            If (a1 <> a3 And a1 <> a4 And a2 <> a3 And a2 <> a4) Then Return 7
        End If
        Err.Raise(9999)

    End Function

    '******************************************************************************************************
    Public Function GenotypeCaseOrdered(ByRef a1 As Integer, ByRef a2 As Integer, ByRef b1 As Integer, ByRef b2 As Integer) As Integer
        'RETURNS: (Integer) a number between 1 and 9 indicating the genotype case considered, based on the ordered observed Alleles
        'ARGUMENTS: a1, a2, b1, b2, the observed alleles. NOTE: a1 and a2 are common to the same individual, b1 and b2 are common to the same individual


        'This function takes two sets of alleles (a1,a2) and (b1,b2), each which are ORDERED
        'its puropse is to identify the genotype case that these two individuals exhibit

        Dim numshared As Integer
        ' The case is found from the counts of heterozygotes and shared alleles, with no
        ' reordering, so ByRef arguments come back unchanged.
        Dim numhomo As Integer
        Dim numhet As Integer

        'This function takes two sets of alleles (a1,a2) and (b1,b2)
        'IT HAS TO BE DONE WITHOUT SORTING THE APLHANUMERICS

        numshared = CInt(NAllelesShared(a1, a2, b1, b2)) 'number of shared alleles

        'determine the number of heterozygotes attended by individuals
        numhet = 0
        If a1 <> a2 Then 'individual 1 is a heterOzygOte
            numhet = numhet + 1
        End If
        If b1 <> b2 Then 'individual 2 is a heterozygote
            numhet = numhet + 1
        End If

        'when both individuals are homozygotes
        If numhet = 0 Then

            ' Both individuals are homozygous, so comparing a1 with b1 is enough.
            If a1 = b1 Then 'a and b are homozygotes but of the same type
                Return 1
            Else 'a and b are homozygotes and differ
                Return 2
            End If
        End If


        'when only one out of two individuals is a heterozygote
        If numhet = 1 Then
            'since ab and aa share only one allele, then individual aa will only share one
            If numshared = 1 Then
                ' With exactly one heterozygote, NAllelesShared can only give 0 or 1. For
                ' (1,1),(1,2) the in-phase count and the crossed count are both 1.
                If a1 = a2 Then 'a1 is the homozygote
                    Return 3
                End If
                If b1 = b2 Then 'b1 is the homozygote
                    Return 4
                End If
                Err.Raise(9999)
            End If

            'if individual ab and aa share two alleles, then aa always shares one
            If numshared = 0 Then 'only one individual is homozygote, the group with N=2
                If a1 = a2 Then 'a1 is homozygote
                    Return 5
                End If
                If b1 = b2 Then 'b1 is homozygote
                    Return 6
                End If
            End If
            'the final case when numshared > 2 or < 0 is automatically rescinded because the first loops
            'would not be completed in this case
            Err.Raise(9999)

        End If

        'when both individuals are heterozygotes
        If numhet = 2 Then
            ' These numbers are not on the GenotypeCase scale. Here 5 is a homozygote and a
            ' heterozygote with nothing shared; there 5 is two identical heterozygotes.
            If numshared = 2 Then Return 7
            If numshared = 1 Then Return 8
            If numshared = 0 Then Return 9
        End If
        Err.Raise(9999)

    End Function

    '******************************************************************************************************
    Public Function TransmissionProbability(ByVal d1 As Integer, ByVal d2 As Integer, ByVal s1 As Integer, _
    ByVal s2 As Integer, ByVal j1 As Integer, ByVal j2 As Integer) As Double
        'RETURNS: TransmissionProbability Double

        'This function measures the likelihood of observing alleles J1 and J2 in
        'offspring given that parents with alleles (d1,d2) and (s1,s2) exibit parentage of J1 and J2

        'The assumptions of this model are (1) Mendelian segregation and inheritance, 
        '(2) independence between loci (non-linkage) (3) loci are bi-allelic, no physical linkage

        'Works by setting possible offspring preferences and determining the genotype case based on parental similarity

        Dim gcase As Integer

        'If the associated alleles among the candidate parents do not list the possible parents in J1 and J2
        'then return 0 since we now know the parentage is not possible, recall that
        'the test it (J1 = D1 amd J2 = S2) or (J1 = D2 and J2 = S1) failed in this implementation

        If Not (ParentageTripletPossible(d1, d2, j1, j2, s1, s2)) Then Return 0

        'get the genotype case of parents
        'from Phd methods for characterizing the genotype case(is now compressed to just one function)
        'define the relative frequencies of parental alleles (// are not known
        'in this methods section, therefore, we set these missing parameters
        ' to some fixed value that gives significant difference between the relative likelihoods of the
        ' different relationship assumptions

        Dim f1 As Double = -1
        ' These frequencies exist only so GenotypeCase has ByRef variables to reorder; they are
        ' never read afterward.
        Dim f2 As Double = -1
        Dim f3 As Double = -1
        Dim f4 As Double = -1
        ' The case here classifies the two parents against each other, not a parent against the
        ' offspring. The triplet check above has already excluded incompatible offspring.
        gcase = GenotypeCase(d1, d2, s1, s2, f1, f2, f3, f4)

        ' Mendelian values: aa x aa and aa x bb give one offspring genotype (1); aa x ab and aa x
        ' bc give two (1/2 each); ab x ac and ab x cd give four (1/4 each). For ab x ab the
        ' homozygous offspring have 1/4 and ab has 1/2.
        If gcase = 1 Then
            Return 1
        ElseIf gcase = 2 Then
            Return 1
        ElseIf gcase = 3 Then
            Return 0.5
        ElseIf gcase = 4 Then
            Return 0.5
        ElseIf gcase = 5 Then
            If (j1 = j2) Then Return 0.25
            Return 0.5
        ElseIf gcase = 6 Then
            Return 0.25
        ElseIf gcase = 7 Then
            Return 0.25
        End If


    End Function

    '******************************************************************************************************
    Public Function TransmissionProbability_OneParentUnknown(ByVal p1 As Integer, ByVal p2 As Integer, _
    ByVal o1 As Integer, ByVal o2 As Integer, ByVal f1 As Double, ByVal f2 As Double) As Double
        'RETURNS: (Double) the theoretical transmission probability of observing the parent and offspring alleles in a known parent and
        '         unknown progeny conditional on observing the relevant allelic types in a known parent
        'ARGUMENTS: p1 and p2 are the identified alleles for the known parent
        '           o1 and o2 are the identififed alleles for the unknown offspring
        '           f1 and f2 are the allelic frequencies observed

        'In the general case, this is a relatively sucessful methods of computing transmission probability of two bi-allelic alleles
        'when the mother, father, or offspring genotype is unknown. However, here we are dealing with
        'just a single parent and an unknown offspring. The single parent is unique in that he is known,
        'whereas the unknown offspring can take any one of the 7 potential genotype cases. This information
        '(NOT J.Hered.2004, 95 (5):438-450**)

        Dim commonalleles As Integer
        ' With no shared allele the offspring cannot descend from this parent, so the result is 0.
        commonalleles = CInt(NAllelesShared(p1, p2, o1, o2))

        'if there are no common alleles, then parentage offspring is not possible, transmission probability is set to 0
        If (commonalleles = 0) Then Return 0

        'In the case we are dealing with the same type of genotype, f1 and f2 should be the same value
        If p1 = p2 AndAlso o1 = o2 Then
            ' A homozygous parent and a homozygous offspring that share an allele carry the same
            ' allele, so both frequencies must be equal. The result is the chance that the unknown
            ' parent gives that allele.
            If Not f1 = f2 Then Err.Raise(9999) 'throw an undefined error if f1 and f2 are not the same value
            Return f1 'any individual with the same allele on each parent/allele, has this probability
        End If

        'consider the case where one individual is a homozygote and other is a heterozygote
        If p1 = p2 AndAlso o1 <> o2 Then
            'if a common allele is shared
            If (o1 = p1) Then Return f2
            ' The result is the frequency of the offspring allele the known parent lacks, since
            ' the unknown parent must supply it.
            If (o2 = p1) Then Return f1
            'we cannot have the situation that the common allele is shared and is not either of the listed, because
            'such an occurance would not be parentage possible, and transmission probability is not 0, therfore
            'this case is automatically rescinded
        End If

        'consider the case where one individual is heterozygote and other is a homozygote
        If p1 <> p2 AndAlso o1 = o2 Then
            'transmission probability of a common allele is simply 1/2 times the frequency of the common allele
            Return 0.5 * f1
        End If

        'consider the case where both individuals are heterozygotes
        If p1 <> p2 AndAlso o1 <> o2 Then
            'first check for the case that both alleles are shared
            If commonalleles = 2 Then Return 0.5 * (f1 + f2)

            'do not need to check for the case that no alleles are shared (commonalleles = 0),
            'this is automatically externally by the first if clause

            'if we made it to this point in the code, then we are dealing with the case that 
            'one of two alleles is shared, we just need to know which one and what the frequency is

            If (o1 = p1) Then Return 0.5 * f2
            ' Half for the known parent's choice of allele, times the frequency of the unmatched
            ' offspring allele. Example: p = (1,2), o = (2,3), f2 = 0.3 gives 0.5 * 0.3 = 0.15.
            If (o1 = p2) Then Return 0.5 * f2
            If (o2 = p1) Then Return 0.5 * f1
            If (o2 = p2) Then Return 0.5 * f1

        End If

        'if the logic falls through to the end, then throw an error
        Err.Raise(9999)
        Return Nothing

    End Function

    '******************************************************************************************************
    Public Function AlleleSharingIndex(ByVal a1 As Integer, ByVal a2 As Integer, _
    ByVal a3 As Integer, ByVal a4 As Integer) As Double
        'RETURNS: (Double) a value between 0, and 1 based on the number of alleles shared between two individuals
        'requires the GenotypeCase function

        'ALLELE SHARING
        'This function works to return the proportion of alleles shared between all four specific paths of a relationship between
        'two individuals that share 1 parent

        Dim f1 As Double = -1
        Dim f2 As Double = -1
        Dim f3 As Double = -1
        Dim f4 As Double = -1
        Dim GenoCase As Integer

        ' GenotypeCase reorders only these local copies and frequencies; the result depends on the
        ' case number alone.
        GenoCase = GenotypeCase(a1, a2, a3, a4, f1, f2, f3, f4)

        If GenoCase = 1 Then
            Return 1 'if the individuals are homo- identical, then they share two alleles down to parent 
            'and will share 2 down to them, in general 2/2 = 1 = 100%
        ElseIf GenoCase = 2 Then
            Return 0 'Homozygous but different individual share 0 alleles
        ElseIf GenoCase = 3 Then
            Return 0.5 '1/2, het and x shares 1, but they can have 1 alleles down to relationship there or . .
        ElseIf GenoCase = 4 Then
            Return 0 'no alleles are shared between individuals
        ElseIf GenoCase = 5 Then
            Return 0.5
        ElseIf GenoCase = 6 Then
            Return 0.25
        ElseIf GenoCase = 7 Then
            Return 0
        End If
        Err.Raise(9999)

    End Function

    '******************************************************************************************************
    Public Function NAllelesShared(ByVal a1 As Integer, ByVal a2 As Integer, _
    ByVal b1 As Integer, ByVal b2 As Integer) As Object
        'RETURNS: (Object) the paired number of common unique alleles between two sets of possible alleles (a1,a2) and (b1,b2)

        Dim numcommon As Integer = 0 'For the number shared among groups
        ' In-phase matches (a1-b1, a2-b2) and crossed matches (a1-b2, a2-b1) are counted apart and
        ' the larger count is returned, so no allele is matched twice. Example: (1,1),(1,2) gives
        ' 1 rather than 2, and (1,2),(2,1) gives 2. The count comes back boxed as Object, so
        ' callers convert it with CInt.
        Dim NumCrossG1G3 As Integer = 0 'for the number shared among crossed links

        'determine similarties in phase
        'This function takes two sets of possible alleles (a1,a2) and (b1,b2)
        'and retains the total number in common
        If (a1 = b1) Then numcommon = numcommon + 1
        If (a2 = b2) Then numcommon = numcommon + 1
        If (a1 = b2) Then NumCrossG1G3 = NumCrossG1G3 + 1
        If (a2 = b1) Then NumCrossG1G3 = NumCrossG1G3 + 1

        'determines which total is greater in phase
        If numcommon > NumCrossG1G3 Then
            Return numcommon
        Else
            Return NumCrossG1G3
        End If

    End Function

    '******************************************************************************************************
    Public Function SimilarityIndex(ByVal a1 As Integer, ByVal a2 As Integer, _
    ByVal a3 As Integer, ByVal a4 As Integer) As Double
        'RETURNS: SimilarityIndex (Double) ranging between 0 and one 

        'requires GenotypeCase Function
        'This function assumes that default arguments same as for genotype case can be extracted. 

        'SIMILARITY
        'calculate similarity between two individuals at one locus based on their genotype case

        Dim GenoCase As Integer
        ' These placeholder frequencies are only reordered by GenotypeCase and never read.
        Dim f1 As Double = -1
        Dim f2 As Double = -1
        Dim f3 As Double = -1
        Dim f4 As Double = -1

        'set the genotype case
        GenoCase = GenotypeCase(a1, a2, a3, a4, f1, f2, f3, f4)

        'identify similarty based on the genotype case
        If GenoCase = 1 Then
            ' Identical genotypes (cases 1 and 5) score 1, a homozygote inside a heterozygote
            ' 0.75, heterozygotes sharing one allele 0.5, and cases with nothing shared fall to 0.
            Return 1
        ElseIf GenoCase = 5 Then
            Return 1
        ElseIf GenoCase = 3 Then
            Return 0.75
        ElseIf GenoCase = 6 Then
            Return 0.5
        Else
            Return 0
        End If

    End Function


End Module
