Imports System.Windows.Forms

Partial Public Class CGenotypesInSample
    Inherits CGenotypeData
    ''' <summary>
    ''' Missing alleles are coded -1. Other codes index the allele dimension of the frequency and
    ''' count arrays.
    ''' </summary>
    Public mGenotypes As Integer(,,) ' this three-dimensional array holds the genotypes for any individuals that are being analyzed. (The other variables in this class hold only general information about the samples held in "genotypes," and any methods just analyze what is contained in mgenotypes). Structure of this array is Individual, Locus, Allele.
    Public SampleIDs() As String ' this holds the sample IDs for the individuals whose genotypes we are storing in Genotypes().

    ' do not use these variables, as they are not calculated every time the genotypes are changed. instead use the NInds and MaxNAlleles properties which recalculate them for you at the time they are called.
    Public mNInds As Integer ' how many individuals are we analyzing? should equal upperbound of genotypes plus 1.

    Private mAlleleFrequencies As Double(,) ' 2-dimensional dynamic array to hold the frequencies of each allele in a local array. first dimension is locus, second dimension is allele code. (so very much like NAllelesInLoci).
    Public AlleleFrequenciesParametric As Double(,) ' holds the allele frequencies used by simulations.
    Public AlleleFrequenciesParents(,) As Double

    Private mAlleleCounts As Integer(,)  ' 2-dimensional dynamic array to hold the counts of each allele.
    ''' <summary>
    ''' Counts typed alleles, not individuals, per locus.
    ''' </summary>
    Private mSampleSizes() As Integer ' 1-dimension array to hold the sample sizes of each locus (indexed by locus).

    Private mLocusIDsEqualLength As String() ' we pad the locusIDs with extra spaces to make them easier to read in printed versions; this variable holds the padded IDs.

    ''' <summary>
    ''' 1 on the diagonal, 0.5 for full sibs, 0.25 for half sibs, 0 for unrelated pairs.
    ''' </summary>
    Private mRelatednessParametric As Double(,) ' holds the parametric relationships.

    Private mGenotypeCounts As Integer(,,) ' holds the number of times each genotype combinations is detected in individuals. Dimensions: Loci, Allele, Allele.

    ''' <summary>
    ''' Built on first use and cached. Only entries with the lower allele first are filled.
    ''' </summary>
    Public ReadOnly Property GenotypeCounts() As Integer(,,)
        Get
            If mGenotypeCounts Is Nothing Then
                CountGenotypes()
            End If
            Return mGenotypeCounts
        End Get
    End Property

    ''' <summary>
    ''' Returns, per locus, the fraction of randomizations whose U equals or exceeds the observed U,
    ''' so ties count as extreme. Alleles from all individuals are pooled two
    ''' per individual so that reordering them redraws genotypes but keeps every allele count, which
    ''' leaves AlleleFrequencies, and so UStat's weights, the same in every randomization.
    ''' </summary>
    Public Function HWTestPValuesRoussetRaymond(ByVal NRandomizations As Double) As Double()
        ' from Rousset and Raymond, Evolution (1995) Vol 49: 1280-1283.

        Dim Output(NLoci - 1) As Double, n, i, Genotypes() As Integer
        Dim U_Original, U_Random As Double

        ' Sized once and fully overwritten for each locus, so no values carry over between loci.
        ReDim Genotypes(2 * NInds - 1)
        For i = 0 To NLoci - 1
            For n = 0 To NInds - 1
                Genotypes(2 * n) = Me.Genotypes(n, i, 0)
                Genotypes(2 * n + 1) = Me.Genotypes(n, i, 1)
            Next
            U_Original = UStat(i, Genotypes)
            For n = 1 To NRandomizations
                RandomizeArray(Genotypes)
                U_Random = UStat(i, Genotypes)
                If U_Random >= U_Original Then
                    Output(i) += 1
                End If
            Next
            ' Example: 37 of 1000 randomizations at or above the observed U gives 0.037.
            Output(i) = Output(i) / NRandomizations
        Next
        Return Output
    End Function

    ''' <summary>
    ''' GenotypeList holds alleles in pairs (2*i, 2*i+1) for individual i and must have 2*NInds
    ''' entries. Only homozygotes add to U, each weighted by 1/p of its allele, so a homozygote for
    ''' a rare allele adds more. Example: one homozygote with p=0.25 and one with p=0.5 give U = 4 +
    ''' 2 = 6.
    ''' </summary>
    Public Function UStat(ByVal locus As Integer, ByRef GenotypeList() As Integer)
        ' Calculates U-statistic, proportional to heterozygosity, following Rousset and Raymond (1995), Evolution 49:1280-1283.
        ' see also Excoffier, GENETICS (1996) 143: 1899-1910, Equation 1.
        Dim Allele1, Allele2, i As Integer
        Dim UIndividual, U As Double

        U = Nothing
        For i = 0 To NInds - 1

            Allele1 = GenotypeList(2 * i)
            Allele2 = GenotypeList(2 * i + 1)

            ' Pairs with either allele missing (-1) add nothing. An allele in the list has a
            ' nonzero count at this locus, so the frequency in the division is above zero.
            If Allele1 <> -1 AndAlso Allele2 <> -1 AndAlso Allele1 = Allele2 Then
                UIndividual = 1 / AlleleFrequencies(locus, Allele1)
                U = U + UIndividual
            End If

        Next

        Return U
    End Function

    Public Function GenotypeCountsToString()
        Dim str As String, allele1, allele2 As Integer, locus, i, NMissing As Integer

        ' output the information about the genepop file
        For locus = 0 To NLoci - 1
            str = str & LocusIDs(locus) & vbCrLf
            For allele1 = 0 To NAlleles(locus) - 1
                For allele2 = allele1 To NAlleles(locus) - 1
                    str = str & AlleleIDs(locus, allele1) & "/" & AlleleIDs(locus, allele2) & vbTab & GenotypeCounts(locus, allele1, allele2) & vbCrLf
                Next

            Next


            NMissing = 0
            For i = 0 To NInds - 1
                allele1 = Genotypes(i, locus, 0)
                allele2 = Genotypes(i, locus, 1)
                If allele1 = -1 And allele2 = -1 Then NMissing = NMissing + 1
            Next

            str = str & "?/?" & vbTab & NMissing & vbCrLf

        Next

        Return str

    End Function

    ''' <summary>
    ''' Only the upper triangle a1 &lt;= a2 is filled. Sorting happens before the missing check: -1
    ''' sorts first, so a genotype with one missing allele becomes (-1, x) and is skipped like a
    ''' fully missing one. Codes must be below MaxNAlleles.
    ''' </summary>
    Public Sub CountGenotypes()
        mGenotypeCounts = New Integer(NLoci - 1, MaxNAlleles - 1, MaxNAlleles - 1) {} ' the indexes are for loci, allele, allele.
        Dim locus, a1, a2, a As Integer

        For locus = 0 To NLoci - 1
            For a = 0 To NInds - 1
                a1 = Genotypes(a, locus, 0)
                a2 = Genotypes(a, locus, 1)

                ' swap the alleles so the one with the lowest allele code is first and the one with the higher allele code is second. This maintains our convention that the genotype of heterozygotes always has the lower allele first.
                ' note: this is why we cannot simply count f(a1,a2) and f(a2,a1), as g(a,b) will only be entered into the array once, not twice!
                If a1 > a2 Then SwapIntegers(a1, a2)

                If a1 <> -1 And a2 <> -1 Then
                    mGenotypeCounts(locus, a1, a2) = mGenotypeCounts(locus, a1, a2) + 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each family of FamilySize occupies a contiguous block: parent "F" at the block start, parent
    ''' "M" next, then FamilySize-2 full sibs. Example: FamilySize=5 and the second family (f=1) use
    ''' index 5, index 6, then sibs 7-9. FamilySize must be at least 2.
    ''' </summary>
    Public Sub SimulateGenotypes_Families(ByVal NFamilies As Integer, ByVal FamilySize As Integer, ByVal Nl As Integer, ByVal Na As Integer)
        ' it will simulate sibling groups of individuals from the same families from parents that are sampled at random from a Hardy-Weinberg population.
        ' family 1 will be labelled with indexes 0 to FamilySize-1, the next family will start at FamilySize, etc.

        Dim i, n, f, m, j, a, aF, aM, bF, bM As Integer
        Dim Sib, AlleleF, AlleleM As Integer
        Dim Frequencies() As Double
        Dim NFullSibs As Integer


        NFullSibs = FamilySize - 2 ' this many full sibs, then the rest random
        Dim NGenotypes As Integer = FamilySize * NFamilies

        ClearData()
        ReDim Genotypes(NGenotypes - 1, Nl - 1, 1)
        ReDim AlleleFrequenciesParametric(Nl - 1, Na - 1)


        ReDim SampleIDs(NGenotypes - 1)
        For f = 0 To NFamilies - 1

            m = f * FamilySize ' get the start point -- this is the index of the mother
            j = m + 1 ' this is the index of the father

            ' assign the sample IDs
            SampleIDs(m) = "F" & f + 1
            SampleIDs(j) = "M" & f + 1
            For i = 1 To NFullSibs
                n = j + i
                SampleIDs(n) = f + 1 & "." & i
            Next

        Next


        For i = 0 To Nl - 1 ' loop through loci
            ' New allele frequencies are drawn for each locus. Draws from them are used as allele
            ' indexes below Na.
            Frequencies = BrokenStickNumbers(Na) ' generate random allele frequencies using Rousset's Broken Stick Method.

            For a = 0 To Na - 1
                AlleleFrequenciesParametric(i, a) = Frequencies(a) ' record in parametric frequencies array.
            Next

            For f = 0 To NFamilies - 1

                m = f * FamilySize ' get the start point -- this is the index of the mother
                j = m + 1 ' this is the index of the father

                ' assign the parent genotypes
                aF = RandomNumberDistribution(Frequencies)
                bF = RandomNumberDistribution(Frequencies)

                aM = RandomNumberDistribution(Frequencies)
                bM = RandomNumberDistribution(Frequencies)

                Genotypes(m, i, 0) = aF
                Genotypes(m, i, 1) = bF
                Genotypes(j, i, 0) = aM
                Genotypes(j, i, 1) = bM

                For n = 1 To NFullSibs

                    Sib = j + n

                    ' get one allele from each parent
                    If RandomDouble() < 0.5 Then AlleleF = aF Else AlleleF = bF
                    If RandomDouble() < 0.5 Then AlleleM = aM Else AlleleM = bM

                    ' update genotypes
                    Genotypes(Sib, i, 0) = AlleleF
                    Genotypes(Sib, i, 1) = AlleleM

                Next
            Next
        Next

        ' clean up--set the # of alleles per locus (it's the same at all loci)
        ReDim NAlleles(Nl - 1)
        For i = 0 To Nl - 1
            NAlleles(i) = Na
        Next

        ' clean up--set the # of individuals and loci
        With Me
            .mNLoci = Nl
            .MaxNAlleles = Na
            ' Set directly so NInds does not fall back to the array bound.
            mNInds = NGenotypes
        End With

    End Sub

    ''' <summary>
    ''' Each offspring gets a uniformly chosen mother and father. The choice is made once, before
    ''' the locus loop, so parentage is the same at every locus and matches mRelatednessParametric.
    ''' </summary>
    Public Sub SimulateGenotypes_RUG(ByVal NMales As Integer, ByVal NFemales As Integer, ByVal NOffspring As Integer, ByVal Nl As Integer, ByVal Na As Integer)
        ' it will simulate offspring of parents that mate at random, with the parents sampled at random from a Hardy-Weinberg population.

        Dim i, n, f, j As Integer
        Dim Frequencies() As Double
        Dim MaleGenotypes(NMales - 1, Nl - 1, 1), FemaleGenotypes(NFemales - 1, Nl - 1, 1) As Integer
        Dim FemaleID(NFemales - 1) As Integer ' holds the ID for the female parent (0 to NFemales-1).
        Dim MaleID(NMales - 1) As Integer ' holds the ID for the male parent (0 to NMales-1).
        Dim MeanSibIBD, VarSibIBD As Double

        ClearData()
        ReDim mRelatednessParametric(NOffspring - 1, NOffspring - 1)

        ReDim Genotypes(NOffspring - 1, Nl - 1, 1)
        ReDim SampleIDs(NOffspring - 1)

        Dim m1, f1, xOffspring, iMale As Integer
        Dim yOffspring, a, aF, aM, bF, bM As Integer
        Dim NSibs(NMales - 1), NSibsFemale(NFemales - 1) As Integer

        ' These now hold, per offspring, the index of its mother and father.
        ReDim FemaleID(NOffspring - 1), MaleID(NOffspring - 1)
        For n = 0 To NOffspring - 1
            j = RandomInteger(0, NFemales - 1)
            iMale = RandomInteger(0, NMales - 1)
            NSibs(iMale) += 1
            NSibsFemale(j) += 1
            FemaleID(n) = j
            MaleID(n) = iMale

            SampleIDs(n) = "F" & j & ".M" & iMale
            ' IDs are padded to 7 characters to align columns in text output. Example: "F3.M12".
            SampleIDs(n) = SampleIDs(n).PadRight(7)
        Next


        ' Relatedness is 1 on the diagonal and 0.25 per shared parent: 0.5 for full sibs, 0.25 for
        ' half sibs and 0 otherwise. It relies on the ReDim above having zeroed the array.
        For xOffspring = 0 To NOffspring - 1

            For yOffspring = 0 To NOffspring - 1

                If xOffspring = yOffspring Then
                    mRelatednessParametric(xOffspring, yOffspring) = 1
                Else
                    ' do they share the mother?
                    If FemaleID(xOffspring) = FemaleID(yOffspring) Then mRelatednessParametric(xOffspring, yOffspring) += 0.25
                    ' do they share the father?
                    If MaleID(xOffspring) = MaleID(yOffspring) Then mRelatednessParametric(xOffspring, yOffspring) += 0.25
                End If

            Next

        Next


        ' Mean and population variance of offspring number per parent, over all NMales+NFemales
        ' parents, taken as E[x^2] - mean^2. Example: male counts 2,0 and female counts 1,1 give
        ' mean 4/4 = 1, E[x^2] = 6/4 = 1.5, variance 0.5.
        For m1 = 0 To NMales - 1
            a = NSibs(m1)
            MeanSibIBD += a
            VarSibIBD += a ^ 2
        Next
        For f1 = 0 To NFemales - 1
            a = NSibsFemale(f1)
            MeanSibIBD += a
            VarSibIBD += a ^ 2
        Next
        MeanSibIBD /= (NMales + NFemales)

        VarSibIBD /= (NMales + NFemales)
        VarSibIBD -= MeanSibIBD ^ 2

        ReDim AlleleFrequenciesParametric(Nl - 1, Na - 1)
        ReDim AlleleFrequenciesParents(Nl - 1, Na - 1)
        For i = 0 To Nl - 1 ' loop through loci
            Frequencies = BrokenStickNumbers(Na) ' generate random allele frequencies using Rousset's Broken Stick Method.

            For a = 0 To Na - 1
                AlleleFrequenciesParametric(i, a) = Frequencies(a) ' record in parametric frequencies array.
            Next

            For f = 0 To NMales - 1

                ' get the genotype for this individual
                aM = RandomNumberDistribution(Frequencies)
                bM = RandomNumberDistribution(Frequencies)
                MaleGenotypes(f, i, 0) = aM
                MaleGenotypes(f, i, 1) = bM

                ' record the frequency of the allele in the parent population
                AlleleFrequenciesParents(i, aM) += 1
                AlleleFrequenciesParents(i, bM) += 1

            Next

            For f = 0 To NFemales - 1

                ' get the genotype for this individual
                aF = RandomNumberDistribution(Frequencies)
                bF = RandomNumberDistribution(Frequencies)
                FemaleGenotypes(f, i, 0) = aF
                FemaleGenotypes(f, i, 1) = bF

                ' record the frequency of the allele in the parent population
                AlleleFrequenciesParents(i, aF) += 1
                AlleleFrequenciesParents(i, bF) += 1

            Next


            For n = 0 To NOffspring - 1


                iMale = MaleID(n)
                j = FemaleID(n)

                ' Offspring allele 0 comes from the mother and allele 1 from the father.
                If RandomDouble() < 0.5 Then aF = FemaleGenotypes(j, i, 0) Else aF = FemaleGenotypes(j, i, 1)
                If RandomDouble() < 0.5 Then aM = MaleGenotypes(iMale, i, 0) Else aM = MaleGenotypes(iMale, i, 1)

                ' update genotypes
                Genotypes(n, i, 0) = aF
                Genotypes(n, i, 1) = aM

            Next

            For a = 0 To Na - 1
                ' Turns parental allele counts into frequencies over 2*(NMales+NFemales) alleles.
                ' Example: 3 males and 2 females give 10 alleles, so a count of 4 becomes 0.4.
                AlleleFrequenciesParents(i, a) /= (2 * NMales + 2 * NFemales)
            Next


        Next

        ' clean up--set the # of alleles per locus (it's the same at all loci)
        ReDim NAlleles(Nl - 1)
        For i = 0 To Nl - 1
            NAlleles(i) = Na
        Next

        ' clean up--set the # of individuals and loci
        With Me
            .mNLoci = Nl
            .MaxNAlleles = Na
            .mNInds = NOffspring
        End With


    End Sub

    ''' <summary>
    ''' Every offspring in a family gets the same family index as both sire and dam, so two
    ''' offspring share both parents or neither. Relatedness is therefore 0.5 within a family and 0
    ''' between families.
    ''' </summary>
    Public Sub SimulateGenotypes_MonogamousPoissonFamilies(ByVal NOffspring As Integer, ByVal Nl As Integer, ByVal Na As Integer)
        ' it will simulate sibling groups of individuals from the same families from parents that are sampled at a Poisson distribution (on average 4 offspring per family).
        ' family 1 will be labelled with indexes 0 to FamilySize-1, the next family will start at FamilySize, etc.

        Dim MyFGT As Integer
        Dim FamilyID(NOffspring - 1) As Integer
        Dim i, n, f, m, j, y, x, aF, aM, bF, bM As Integer
        Dim mySire(NOffspring - 1), myDam(NOffspring - 1) As Integer
        Dim Frequencies() As Double
        Dim a, a1, i1, n1, FamilySize As Integer

        ClearData()
        ReDim mRelatednessParametric(NOffspring - 1, NOffspring - 1)
        ReDim Genotypes(NOffspring - 1, Nl - 1, 1)
        ReDim SampleIDs(NOffspring - 1)

        ' get the genotypes for the offspring. we do this by loading up older families with more members than younger ones, then loading up the younger ones as the array gradually fills up.
        ReDim mySire(NOffspring - 1), myDam(NOffspring - 1)
        ' A Poisson draw of 0 still uses up a family number. The loop exits in the middle of the
        ' family that passes NOffspring, so the last family can be truncated or empty. Parents are
        ' still simulated for every family counted in MyFGT.
        Do
            MyFGT = MyFGT + 1 ' this is the # of this family
            FamilySize = RandomNumberPoisson(4) ' choose how many offspring this couple had
            For n1 = 0 To FamilySize - 1
                i1 = i1 + 1
                If i1 > NOffspring Then Exit Do ' if we're at the end of filling up the individuals then quit! Done!

                ' record a & b as having family MyFGT-1

                mySire(i1 - 1) = MyFGT - 1
                myDam(i1 - 1) = MyFGT - 1
                SampleIDs(i1 - 1) = "Family" & MyFGT & ".Sib " & n1 + 1 ' assign the genotype's sample ID.
            Next
        Loop


        Dim DamGenotypes(,,) As Integer
        Dim SireGenotypes(,,) As Integer


        For x = 0 To NOffspring - 1

            For y = 0 To NOffspring - 1

                If x = y Then
                    mRelatednessParametric(x, y) = 1
                Else
                    ' do they share the father?
                    If mySire(x) = mySire(y) Then mRelatednessParametric(x, y) += 0.25
                    ' do they share the mother?
                    If myDam(x) = myDam(y) Then mRelatednessParametric(x, y) += 0.25
                End If

            Next

        Next


        ' simulate the genotypes of the parents and of their offspring at each locus.
        ReDim AlleleFrequenciesParametric(Nl - 1, Na - 1)
        ReDim AlleleFrequenciesParents(Nl - 1, Na - 1)
        ' Must follow the family loop, because MyFGT is only known once it ends. Both are indexed
        ' by family.
        ReDim DamGenotypes(MyFGT - 1, Nl - 1, 0 To 1), SireGenotypes(MyFGT - 1, Nl - 1, 0 To 1)

        For i = 0 To Nl - 1 ' loop through loci
            Frequencies = BrokenStickNumbers(Na) ' generate random allele frequencies using Rousset's Broken Stick Method.

            For a = 0 To Na - 1
                AlleleFrequenciesParametric(i, a) = Frequencies(a) ' record in parametric frequencies array.
            Next

            For f = 0 To MyFGT - 1

                ' get the genotypes of the parents of this family
                aF = RandomNumberDistribution(Frequencies)
                bF = RandomNumberDistribution(Frequencies)
                aM = RandomNumberDistribution(Frequencies)
                bM = RandomNumberDistribution(Frequencies)

                DamGenotypes(f, i, 0) = aF
                DamGenotypes(f, i, 1) = bF

                SireGenotypes(f, i, 0) = aM
                SireGenotypes(f, i, 1) = bM

                ' record the frequency of the allele in the parent population
                AlleleFrequenciesParents(i, aF) += 1
                AlleleFrequenciesParents(i, bF) += 1
                AlleleFrequenciesParents(i, aM) += 1
                AlleleFrequenciesParents(i, bM) += 1


            Next

            For n = 0 To NOffspring - 1


                a1 = myDam(n)
                f = mySire(n)

                ' Allele 0 of each offspring comes from the sire and allele 1 from the dam.
                If RandomDouble() < 0.5 Then m = SireGenotypes(f, i, 0) Else m = SireGenotypes(f, i, 1)
                If RandomDouble() < 0.5 Then j = DamGenotypes(a1, i, 0) Else j = DamGenotypes(a1, i, 1)

                ' update genotypes
                Genotypes(n, i, 0) = m
                Genotypes(n, i, 1) = j

            Next

            For a = 0 To Na - 1
                ' Each family contributes four parental alleles. Example: 25 families give 100
                ' alleles, so an allele drawn 30 times has a parental frequency of 0.3.
                AlleleFrequenciesParents(i, a) /= (4 * MyFGT)
            Next

        Next

        ' clean up--set the # of alleles per locus (it's the same at all loci)
        ReDim NAlleles(Nl - 1)
        For i = 0 To Nl - 1
            NAlleles(i) = Na
        Next

        ' clean up--set the # of individuals and loci
        With Me
            .mNLoci = Nl
            .MaxNAlleles = Na
            .mNInds = NOffspring
        End With

    End Sub

    ''' <summary>
    ''' Allocates a new array and copies element by element, so changes to the copy do not touch
    ''' mGenotypes.
    ''' </summary>
    Public Function GenotypesCopy() As Integer(,,)
        Dim n, i As Integer

        Dim OrigGenotypes As Integer(,,) = Genotypes
        Dim NewGenotypes(NInds - 1, NLoci - 1, 1) As Integer
        For n = 0 To NInds - 1
            For i = 0 To NLoci - 1
                NewGenotypes(n, i, 0) = OrigGenotypes(n, i, 0)
                NewGenotypes(n, i, 1) = OrigGenotypes(n, i, 1)
            Next
        Next
        Return NewGenotypes
    End Function

    ''' <summary>
    ''' Entries at or above NAlleles(n) stay 0.
    ''' </summary>
    Public Function AlleleFrequenciesCopy() As Double(,)
        ' makes a copy of a frequency table
        Dim AlleleFrequencies As Double(,) = Me.AlleleFrequencies
        Dim AF(NLoci - 1, MaxNAlleles - 1) As Double
        Dim n, a As Integer

        For n = 0 To NLoci - 1
            For a = 0 To NAlleles(n) - 1

                AF(n, a) = AlleleFrequencies(n, a)

            Next
        Next

        Return AF

    End Function

    ''' <summary>
    ''' Renumbers allele codes at each locus to 0..k-1 in order of first appearance, scanning
    ''' individuals and allele 0 before allele 1. Example: codes 12, 7, 12, 3 become 0, 1, 0, 2, and
    ''' the locus row of NewAlleleIDs becomes 12, 7, 3, so AlleleIDs keeps the original codes for
    ''' reports.
    ''' </summary>
    Public Sub ConvertGenotypesToAlleleNumbers()

        ' we also need to renumber the alleles and get rid of all the unused ones.
        Dim allele, i As Integer
        Dim found As Boolean
        ' Allows at most 200 distinct alleles per locus.
        Dim NewAlleleIDs(NLoci - 1, 199) As Integer ' (locus, allele, NSamples)
        Dim NewMaxNAlleles As Integer
        Dim NewNAlleles(NLoci - 1) As Integer
        Dim InitialAlleleCodes As Integer(,,)
        Dim x, y, NSamples, NumLoci As Integer


        ' set convenience variables
        NumLoci = NLoci
        NSamples = NInds
        ' Arrays are reference types, so this aliases mGenotypes and the renumbering below
        ' rewrites it in place.
        InitialAlleleCodes = mGenotypes

        ' loop through evey possible allele and renumber it
        For x = 0 To NumLoci - 1

            For y = 0 To NSamples - 1
                allele = InitialAlleleCodes(y, x, 0)
                If allele = -1 Then InitialAlleleCodes(y, x, 0) = -1 : GoTo Loc1
                found = False

                ' When a match is found, Exit For leaves i at the matching index, and that index
                ' is written below. A new allele sets i explicitly instead.
                For i = 0 To NewNAlleles(x) - 1

                    If NewAlleleIDs(x, i) = allele Then
                        found = True
                        Exit For
                    End If

                Next

                If found = False Then
                    NewNAlleles(x) += 1
                    NewAlleleIDs(x, NewNAlleles(x) - 1) = allele
                    i = NewNAlleles(x) - 1
                    If NewNAlleles(x) > NewMaxNAlleles Then
                        NewMaxNAlleles = NewNAlleles(x)
                    End If
                End If

                InitialAlleleCodes(y, x, 0) = i


Loc1:
                allele = InitialAlleleCodes(y, x, 1)
                If allele = -1 Then InitialAlleleCodes(y, x, 1) = -1 : GoTo Loc2
                found = False

                For i = 0 To NewNAlleles(x) - 1

                    If NewAlleleIDs(x, i) = allele Then
                        found = True
                        Exit For
                    End If

                Next

                If found = False Then
                    NewNAlleles(x) += 1
                    NewAlleleIDs(x, NewNAlleles(x) - 1) = allele
                    i = NewNAlleles(x) - 1
                    If NewNAlleles(x) > NewMaxNAlleles Then
                        NewMaxNAlleles = NewNAlleles(x)
                    End If
                End If

                InitialAlleleCodes(y, x, 1) = i


Loc2:
            Next
        Next

        ' clipping array
        ReDim Preserve NewAlleleIDs(NumLoci - 1, NewMaxNAlleles - 1)

        ' clean up
        With Me

            .MaxNAlleles = NewMaxNAlleles
            .Genotypes = InitialAlleleCodes
            .NAlleles = NewNAlleles
            .mAlleleIDs = NewAlleleIDs

        End With

    End Sub

    ''' <summary>
    ''' Only population 0 of the file is loaded.
    ''' </summary>
    Public Function ReadGENEPOPFile(Optional ByVal strPath As String = "") As Boolean
        Dim GENEPOP As New CGENEPOPGenotypes

        If GENEPOP.ReadGENEPOPFile(strPath) = False Then Return False
        ClearData()

        If GENEPOP.NPops <> 1 Then
            MessageBox.Show("This data set appears to have more than one population in it. Only the first population will be read.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        ' convenience variables
        Dim i, N As Integer


        ' set convenience variables
        mNInds = GENEPOP.NIndsPerPop(0)
        mNLoci = GENEPOP.NLoci
        ReDim SampleIDs(mNInds - 1)
        For i = 0 To mNInds - 1
            SampleIDs(i) = GENEPOP.IndIDs(0, i)
        Next
        ReDim mSampleSizes(GENEPOP.NLoci - 1)
        For N = 0 To GENEPOP.NLoci - 1
            mSampleSizes(N) = GENEPOP.SampleSizes(0, N)
        Next

        ' copy the new data into the array. we just read the first population.
        ReDim Genotypes(mNInds - 1, mNLoci - 1, 1)
        For i = 0 To mNInds - 1
            For N = 0 To mNLoci - 1
                Genotypes(i, N, 0) = GENEPOP.Genotypes(0, i, N, 0)
                Genotypes(i, N, 1) = GENEPOP.Genotypes(0, i, N, 1)
            Next
        Next

        With Me
            .ID = GENEPOP.ID
            .mLocusIDs = GENEPOP.LocusIDs
            .NAlleles = GENEPOP.NAlleles
            .MaxNAlleles = GENEPOP.MaxNAlleles
            .AlleleIDs = GENEPOP.AlleleIDs
        End With

        Return True

    End Function

    ''' <summary>
    ''' GENEPOP must already hold data. PopToRead is a zero-based population index. Locus IDs,
    ''' allele IDs and allele numbers are taken from the whole GENEPOP object and are not recomputed
    ''' for the chosen population.
    ''' </summary>
    Public Function ReadDataFromGENEPOPFile_SinglePopulation(ByRef GENEPOP As CGENEPOPGenotypes, ByVal PopToRead As Integer, Optional ByVal strPath As String = "") As Boolean
        ' same as function in data_coancestry_v1_0:population but for a single population only.

        Dim i, N, Ind, locus As Integer

        ClearData()
        With Me

            mNInds = GENEPOP.NIndsPerPop(PopToRead)
            .mNLoci = GENEPOP.NLoci
            .ID = GENEPOP.ID
            .mLocusIDs = GENEPOP.LocusIDs

            .NAlleles = GENEPOP.NAlleles

            .MaxNAlleles = GENEPOP.MaxNAlleles

            .AlleleIDs = GENEPOP.AlleleIDs
        End With

        ' copy the new data into the array.

        ReDim SampleIDs(mNInds - 1)
        For i = 0 To mNInds - 1
            SampleIDs(i) = GENEPOP.IndIDs(PopToRead, i)
        Next

        ReDim mSampleSizes(GENEPOP.NLoci - 1)
        For N = 0 To GENEPOP.NLoci - 1
            mSampleSizes(N) = GENEPOP.SampleSizes(PopToRead, N)
        Next


        ReDim Genotypes(mNInds - 1, mNLoci - 1, 1)
        For Ind = 0 To mNInds - 1
            For locus = 0 To mNLoci - 1
                Genotypes(Ind, locus, 0) = GENEPOP.Genotypes(PopToRead, Ind, locus, 0)
                Genotypes(Ind, locus, 1) = GENEPOP.Genotypes(PopToRead, Ind, locus, 1)
            Next
        Next

        Return True

    End Function

    ''' <summary>
    ''' The local SampleIDs, LocusIDs and Genotypes shadow the members of the same names and are
    ''' assigned through Me below. ClearData runs first so no cached counts or sizes from earlier
    ''' data survive.
    ''' </summary>
    Public Sub SimulateGenotypesFromBrokenStickFrequencies(ByVal NumberOfInds As Integer, ByVal NumberOfLoci As Integer, ByVal NumberOfAllelesPerLocus As Integer, Optional ByVal blnRemoveAllelesNotSampled As Boolean = True)
        ' it creates a genotypes array in memory of the specified size and with the specified number of individuals, loci, and alleles. It also deletes the old array in memory.
        ' it uses the broken-stick method of Rousset and Raymond for Arlequin.

        Dim bs() As Double, n1, n2 As Integer
        Dim LocusIDs(NumberOfLoci - 1) As String
        Dim SampleIDs(NumberOfInds - 1) As String
        Dim locus As Integer
        Dim Ind As Integer
        Dim Genotypes(NumberOfInds - 1, NumberOfLoci - 1, 1) As Integer ' (sample, locus, haplotype)

        ' delete old data--set everything to 0 in the data file
        ClearData()

        ' set some static vars in memory to fix future redim preserve problems
        For Ind = 0 To NumberOfInds - 1
            SampleIDs(Ind) = "Sample-" & Ind + 1 ' give the sample an ID
        Next


        For locus = 0 To NumberOfLoci - 1
            LocusIDs(locus) = "Locus-" & locus + 1 ' give the locus an ID
        Next


        For locus = 0 To NumberOfLoci - 1
            bs = BrokenStickNumbers(NumberOfAllelesPerLocus) ' generate random allele frequencies using Rousset's Broken Stick Method.
            For Ind = 0 To NumberOfInds - 1

                ' get a diploid genotype from these frequencies and assign it to mGenotypes
                n1 = RandomNumberDistribution(bs)
                n2 = RandomNumberDistribution(bs)

                ' sort the alleles so the lowest one is first
                If n1 > n2 Then SwapIntegers(n1, n2)

                ' record the genotype of the individual
                Genotypes(Ind, locus, 0) = n1
                Genotypes(Ind, locus, 1) = n2

            Next
            bs = Nothing
        Next

        ' set the convenience variables
        With Me
            .mNLoci = NumberOfLoci
            .mLocusIDs = LocusIDs
            .mNInds = NumberOfInds
            .SampleIDs = SampleIDs
            .Genotypes = Genotypes
        End With

        ' With renumbering, alleles never drawn are dropped, so NAlleles can be below
        ' NumberOfAllelesPerLocus. Otherwise every locus keeps the full count, and MaxNAlleles,
        ' still 0 from ClearData, is recomputed from mNAlleles.
        If blnRemoveAllelesNotSampled = True Then
            ConvertGenotypesToAlleleNumbers()
        Else
            ' set the # of alleles at each locus
            ReDim mNAlleles(NumberOfLoci - 1)
            For locus = 0 To NumberOfLoci - 1
                mNAlleles(locus) = NumberOfAllelesPerLocus
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes a GENEPOP file with one population. Codes are shifted by 1, so the missing code -1 is
    ''' written as "00", GENEPOP's missing allele. The "00" format fills two digits for codes 0 to
    ''' 98.
    ''' </summary>
    Public Function GENEPOPFileToString() As String
        Dim i, locus As Integer
        Dim str As String

        If ID = "" Then
            str = "Genepop file" & vbCrLf
        Else
            str = ID & vbCrLf
        End If
        ' A fresh array holds Nothing strings, and Nothing compares equal to "", so every locus
        ' falls back to a generated name.
        If LocusIDs Is Nothing Then ReDim mLocusIDs(NLoci - 1)
        For locus = 0 To NLoci - 1
            If LocusIDs(locus) = "" Then
                str = str & "Locus-" & locus & vbCrLf
            Else
                str = str & LocusIDs(locus) & vbCrLf
            End If
        Next
        str = str & "POP" & vbCrLf
        For i = 0 To NInds - 1
            If SampleIDs(i) = "" Then
                str = str & "Ind-" & i
            Else
                str = str & SampleIDs(i)
            End If
            str = str & ", "
            For locus = 0 To NLoci - 1

                ' add 1 to the allele numbers, because GENEPOP files start at 1 but the program starts at 0.
                str = str & Format(Genotypes(i, locus, 0) + 1, "00")
                str = str & Format(Genotypes(i, locus, 1) + 1, "00")
                If locus < NLoci - 1 Then str = str & " "

            Next

            If i < NInds - 1 Then str = str & vbCrLf
        Next

        Return str

    End Function


    ' *************************************************************************
    ' ********************* Properties of Object ******************************
    ' *************************************************************************
    Public Property Genotypes() As Integer(,,)
        Get
            Return mGenotypes
        End Get
        Set(ByVal Value As Integer(,,))
            mGenotypes = Value
        End Set
    End Property

    Public Overridable ReadOnly Property AlleleFrequencies() As Double(,)
        Get
            If mAlleleFrequencies Is Nothing Then CalculateCountsFrequenciesSampleSizes()
            Return mAlleleFrequencies
        End Get
    End Property

    Public ReadOnly Property AlleleCounts() As Integer(,)
        Get
            If mAlleleCounts Is Nothing Then CalculateCountsFrequenciesSampleSizes()
            Return mAlleleCounts
        End Get
    End Property

    ''' <summary>
    ''' Per-individual heterozygosity over all loci. A locus with both alleles missing counts as
    ''' homozygous, one with a single missing allele as heterozygous, and the denominator is always
    ''' NLoci.
    ''' </summary>
    Public Function Hobs_Inds() As Single()
        Dim j, k, allele_1, allele_2, NHets As Integer
        Dim Hobs(NInds - 1) As Single
        For k = 0 To NInds - 1
            ' record the number of heterozygous loci observed
            NHets = 0

            For j = 0 To NLoci - 1
                ' get the alleles and count the number of loci at which the two alleles differ
                allele_1 = mGenotypes(k, j, 0)
                allele_2 = mGenotypes(k, j, 1)
                If allele_1 <> allele_2 Then NHets = NHets + 1
            Next j
            ' record the heterozygosity estimates
            Hobs(k) = NHets / NLoci
        Next k
        Return Hobs
    End Function
    ''' <summary>
    ''' Only individuals with both alleles typed count. A locus with none typed reports 0.
    ''' </summary>
    Public Function Hobs() As Double()
        Dim NTyped As Integer
        Dim Heterozygosity(NLoci - 1) As Double
        Dim j, k, allele_1, allele_2, AllelePairsHet As Integer
        For k = 0 To NLoci - 1
            ' record the number of alleles types observed
            NTyped = 0
            AllelePairsHet = 0
            For j = 0 To NInds - 1
                ' get the alleles and count the number of alleles and the number of allele pairs that are in a sample for which at least one of the alleles was typed
                allele_1 = mGenotypes(j, k, 0)
                allele_2 = mGenotypes(j, k, 1)
                If allele_1 <> -1 And allele_2 <> -1 Then
                    NTyped += 1
                    If allele_1 <> allele_2 Then AllelePairsHet += 1
                End If
            Next j
            ' get the observed heterozygosity if the number of pairs > 0
            ' record the heterozygosity estimates
            If NTyped > 0 Then Heterozygosity(k) = AllelePairsHet / NTyped
        Next k
        Return Heterozygosity
    End Function

    ''' <summary>
    ''' Returns n/(n-1) * (1 - sum p^2) with n = SampleSizes(i), the number of typed alleles.
    ''' Example: two alleles at 0.5 and n=10 give 0.5 * 10/9 = 0.556.
    ''' </summary>
    Public Function Hexp() As Double()
        ' theory says that x(y-1)(1-sum(piSqr))/(x-1) is a superior estimate of Hexp than just straight sum(piSqr). We will call this ChakrabortyHIIIExp (Chakraborty's HIII estimate).
        ' note that Excoffier's Arlequin package computes Chakraborty's HIII estimate of Hexp. i checked this from a run, and it uses this formula. With small sample sizes it reduced estimates by as much as 4%.
        Dim i As Integer
        Dim ChakrabortyHIIIExp(NLoci - 1) As Double

        For i = 0 To NLoci - 1
            ChakrabortyHIIIExp(i) = 1
            Dim a As Integer
            For a = 0 To mNAlleles(i) - 1

                ChakrabortyHIIIExp(i) -= AlleleFrequencies(i, a) ^ 2

            Next
            ChakrabortyHIIIExp(i) *= SampleSizes(i) / (SampleSizes(i) - 1)

        Next

        Return ChakrabortyHIIIExp
    End Function
    Public Function HexpToString() As String
        Dim HexpValues() As Double = Hexp()
        Dim str As String
        For i As Integer = 0 To NLoci - 1
            str &= LocusIDsPadded(i) & vbTab & Format(HexpValues(i), "0.00")
            If i < NLoci - 1 Then str &= vbCrLf
        Next
        Return str
    End Function

    ''' <summary>
    ''' Unweighted mean over loci, regardless of how many individuals were typed at each.
    ''' </summary>
    Public Function AvgHexp() As Double
        Dim dataset() As Double = Hexp()
        Dim Value As Double

        Dim L As Integer
        For L = 0 To NLoci - 1
            Value = Value + dataset(L)
        Next
        Return (Value / NLoci)
    End Function

    ''' <summary>
    ''' Unweighted mean. Loci with no typed individuals contribute 0.
    ''' </summary>
    Public Function AvgHobs() As Double
        Dim dataset() As Double = Hobs()
        Dim Value As Double

        Dim L As Integer
        For L = 0 To NLoci - 1
            Value += dataset(L)
        Next
        Return Value / NLoci
    End Function

    ''' <summary>
    ''' Sample sizes count alleles, not individuals: a fully typed individual adds 2 and a
    ''' half-typed one adds 1. The ReDim clears the counts, so repeated calls do not accumulate.
    ''' Allele codes must lie in 0..MaxNAlleles-1.
    ''' </summary>
    Public Sub CalculateCountsFrequenciesSampleSizes()
        ' this subroutine calculates allele counts, sample sizes and relative allele frequencies for a population.
        ' if ByVal AllowSingleCounts=True (i.e., you have only (say) 1 allele count at a locus, then we permit the hardy-weinberg function to compute 2-count alleles, because we know that with 1 allele, they can only be 2-allele hardy-weinberg combinations (even if allelic loss is occurring).
        'amplified. In this case, we give a 0 count to each class and let the HW function compute everything as though one allele was observed once, and one was observed 0 times.

        Dim A, B, i As Integer
        Dim f As Double

        ' set the dimensions of the arrays
        ReDim mAlleleCounts(NLoci - 1, MaxNAlleles - 1), mAlleleFrequencies(NLoci - 1, MaxNAlleles - 1), mSampleSizes(NLoci - 1)

        ' loop through every locus
        For i = 0 To NLoci - 1
            ' set sample size to 0
            mSampleSizes(i) = 0

            Dim Sum As Double = 0
            For A = 0 To NInds - 1

                ' increase sample size by 1 if it is not missing
                B = mGenotypes(A, i, 0)
                If B <> -1 Then
                    mAlleleCounts(i, B) += 1
                    mSampleSizes(i) += 1
                End If

                ' increase number of alleles in sample by 1 if it is not missing
                B = mGenotypes(A, i, 1)
                If B <> -1 Then
                    mAlleleCounts(i, B) += 1
                    mSampleSizes(i) += 1
                End If

            Next A

            ' Only codes below NAlleles(i) are summed, so any allele coded at or above NAlleles(i)
            ' leaves the sum below 1 and raises the error. A locus with no typed alleles gives 0/0
            ' = NaN; comparisons with NaN are false, so the check does not raise for it.
            For A = 0 To NAlleles(i) - 1
                f = mAlleleCounts(i, A) / SampleSizes(i)
                mAlleleFrequencies(i, A) = f
                Sum += f
            Next

            'sum of frequencies must equal 1, if not throw an error.
            If Sum < 0.9999 Or Sum > 1.00001 Then
                Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & "Problem: Allele frequencies don't sum to 1.0.")
            End If


        Next i

    End Sub

    ''' <summary>
    ''' Example: p=0.3 and q=0.2 give 0.09 for the homozygote pp and 0.12 for the heterozygote pq.
    ''' </summary>
    Function HWProbability(ByVal locus As Integer, ByVal allele1 As Integer, ByVal allele2 As Integer) As Double
        'This function calculates the probability under Hardy-Weinberg equilibrium for the joint genotype of two alleles.
        'Returns the Hardy-Weinberg genotypic probability, given the allele frequencies at the locus.
        'the output of this function is the HW probability for locus locus and genotype (allele1, allele2)
        If allele1 = allele2 Then
            Return (AlleleFrequencies(locus, allele1) ^ 2)
        Else : Return (2 * AlleleFrequencies(locus, allele1) * AlleleFrequencies(locus, allele2))
        End If
    End Function

    Public Function GenotypesToString() As String


        Dim i As Integer
        Dim L As Integer
        Dim A1 As Integer
        Dim a2 As Integer
        Dim Str As String
        Dim eS1 As String, eS2 As String
        Dim rtnStr As String

        If mGenotypes Is Nothing Then
            Err.Raise(9999)
        Else

            ' get data from the mGenotypes array and output it to a string all Genotypes belonging to the same individual
            ' e.g. 1  2  1   2 would correspond to the Genotypes for a single individual with 3 loci named 1, 2, and 3 at loci 1, 2, and 3, respectively.
            ' records were named by row number - SampleIDs(i) - and input from a spreadsheet which was composed of L rows and N columns, each row representing a different locus and each column, a different individual

            For i = 0 To NInds - 1
                Str = SampleIDs(i) & vbTab 'the first number is always the individual identifier
                For L = 0 To NLoci - 1

                    ' the next two numbers are the two alleles for the individual
                    A1 = mGenotypes(i, L, 0)
                    a2 = mGenotypes(i, L, 1)
                    ' Missing alleles print as "???". The first allele is padded left and the
                    ' second right, so the "/" lines up across rows.
                    If A1 = -1 Then eS1 = "???" Else eS1 = CStr(AlleleIDs(L, A1)).PadLeft(3)
                    If a2 = -1 Then eS2 = "???" Else eS2 = CStr(AlleleIDs(L, a2)).PadRight(3)
                    Str &= eS1 & "/" & eS2

                    ' a tab separates each locus.
                    If L < NLoci - 1 Then Str = Str & vbTab
                Next
                rtnStr &= Str
                If i < NInds - 1 Then rtnStr &= vbCrLf
            Next

        End If
        Return rtnStr

    End Function


    Public ReadOnly Property SampleSizes() As Integer()
        Get
            If mSampleSizes Is Nothing Then
                CalculateCountsFrequenciesSampleSizes()
            End If
            Return mSampleSizes
        End Get
    End Property

    Public ReadOnly Property MaxLAlleleIDs() As Integer
        Get
            Dim HolderMax As Integer

            ' return the length of the longest name (may be locus# or allele#)
            Return HolderMax

        End Get
    End Property

    Public Function AlleleFrequenciesToString() As String

        Dim i, A As Integer
        Dim f As Double
        Dim str As New System.Text.StringBuilder

        For i = 0 To NLoci - 1
            str.Append(LocusIDs(i) & vbCrLf)
            For A = 0 To NAlleles(i) - 1
                str.Append(AlleleIDs(i, A) & vbTab)
                f = AlleleFrequencies(i, A)
                ' Zero frequencies print as "-" instead of 0.0000.
                If f = 0 Then str.Append("-" & vbCrLf)
                If f > 0 Then str.Append(Format(f, "0.0000") & vbCrLf)
            Next
            If i < NLoci - 1 Then str.AppendLine()
        Next

        Return str.ToString
    End Function


    Public Function SampleSizesToString() As String

        Dim L As Integer
        Dim str As String

        For L = 0 To NLoci - 1
            str = str & LocusIDsPadded(L) & vbTab & SampleSizes(L)
            If L < NLoci - 1 Then str = str & vbCrLf
        Next

        Return str
    End Function


    ''' <summary>
    ''' Counts distinct codes seen at each locus, not the highest code + 1, so codes must run from 0
    ''' without gaps for NAlleles to cover them. The flag array only accepts codes 0-999.
    ''' </summary>
    Public Sub CountAlleles()

        Dim i, j As Integer
        Dim x As Integer, v As Boolean()
        ReDim v(999)

        ' set N and dim the variables
        ReDim mNAlleles(NLoci - 1)

        For i = 0 To NLoci - 1

            ' reset the array
            ReDim v(999)

            ' get the new array of alleles 
            For j = 0 To NInds - 1
                x = mGenotypes(j, i, 0)
                If x <> -1 AndAlso v(x) = False Then
                    mNAlleles(i) += 1
                    v(x) = True
                End If

                x = mGenotypes(j, i, 1)
                If x <> -1 AndAlso v(x) = False Then
                    mNAlleles(i) += 1
                    v(x) = True
                End If


            Next j

        Next i

    End Sub
    ' **********************
    Public ReadOnly Property NInds() As Integer
        ' gets the number of inds
        Get
            ' 0 means "not yet known", so ClearData's reset makes this re-read the array bound. A
            ' nonzero value is kept even if Genotypes is replaced later.
            If mNInds = 0 Then mNInds = Genotypes.GetUpperBound(0) + 1
            Return mNInds
        End Get

    End Property
    Public Property MaxNAlleles() As Integer
        Get
            ' 0 means "not computed". Once nonzero, it is not recomputed when genotypes change, so
            ' assigning 0 forces a recount.
            If mMaxNAlleles = 0 Then
                Dim k As Integer
                For k = 0 To NLoci - 1
                    If mNAlleles Is Nothing Then CountAlleles()
                    If mNAlleles(k) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(k)
                Next k
            End If
            Return mMaxNAlleles
        End Get
        Set(ByVal Value As Integer)
            mMaxNAlleles = Value
        End Set
    End Property
    ' ***********************************************************************
    ' gets the number of alleles for each locus or sets the number of alleles for each locus
    ' ***********************************************************************
    Public Property NAlleles() As Integer()

        Get
            If mNAlleles Is Nothing Then
                CountAlleles()
            End If
            Return mNAlleles
        End Get

        Set(ByVal Value As Integer())
            mNAlleles = Value
        End Set

    End Property

    Public Function LocusIDsPaddedLength() As Integer
        ' Takes the width from the first locus, so it needs at least one locus and padded IDs of
        ' equal length.
        Return Len(LocusIDsPadded(0))
    End Function

    Public Function NAllelesToString() As String
        Dim i As Integer
        Dim str As String

        str = "Locus".PadRight(LocusIDsPaddedLength) & vbTab & "NAlleles" & vbCrLf
        For i = 0 To NLoci - 1
            str = str & LocusIDsPadded(i) & vbTab & NAlleles(i)
            If i < NLoci - 1 Then str = str & vbCrLf
        Next

        Return str
    End Function

    Public Property AlleleIDs() As Integer(,)

        Get
            ' Default IDs are 1-based (code + 1), matching the numbering GENEPOPFileToString
            ' writes.
            If mAlleleIDs Is Nothing Then
                Dim NewAlleleIDs(NLoci - 1, MaxNAlleles - 1) As Integer
                Dim i, n As Integer
                For i = 0 To NLoci - 1
                    For n = 0 To NAlleles(i) - 1
                        NewAlleleIDs(i, n) = n + 1
                    Next
                Next
                mAlleleIDs = NewAlleleIDs
            End If
            Return mAlleleIDs
        End Get

        Set(ByVal Value As Integer(,))
            mAlleleIDs = Value
        End Set

    End Property

    Public Sub ClearGenotypes()
        ' Completely deletes the genotypes present in memory

        'reset our allele and sample size variables
        Dim a(0, 0, 0) As Integer
        Genotypes = a
        ReDim mNAlleles(0), mSampleSizes(0), mAlleleFrequencies(0, 0), mAlleleCounts(0, 0)

        ' set everything to nothing to save time and allow garbage collector to do its job
        Genotypes = Nothing
        mNAlleles = Nothing
        mSampleSizes = Nothing
        mAlleleFrequencies = Nothing
        mAlleleCounts = Nothing

        mMaxNAlleles = 0


    End Sub

    ''' <summary>
    ''' Zeroing mNInds, mNLoci and mMaxNAlleles makes their properties recompute from the next data
    ''' set.
    ''' </summary>
    Public Sub ClearData()

        'clear all data in object, resetting it to its originally-instantiated state
        ' this deletes all data, deleting the object from memory once garbage collection thinks it can.

        ' reset our allele and sample size variables
        Dim a(0, 0, 0) As Integer
        Genotypes = a
        ReDim mNAlleles(0), mSampleSizes(0), mAlleleFrequencies(0, 0), mAlleleCounts(0, 0), SampleIDs(0)
        ID = ""
        mNInds = 0
        mNLoci = 0
        mMaxNAlleles = 0

        ' set everything to nothing to save time and allow garbage collector to do its job
        mAlleleCounts = Nothing
        mAlleleFrequencies = Nothing
        Genotypes = Nothing
        mNAlleles = Nothing
        mSampleSizes = Nothing
        mGenotypeCounts = Nothing
        mAlleleIDs = Nothing
        mLocusIDs = Nothing
        mLocusIDsPadded = Nothing

    End Sub

End Class
