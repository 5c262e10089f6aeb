''' <summary>
''' Describes a population tree in which sampled demes merge pairwise into ancestral populations
''' going back in time, with one constant Ne for every population.
''' </summary>
Public Class CIsolationHistory

    Public ID As String 'short unique identifier for the sampling scheme
    Public NSamples As Integer 'number of demes directly sampled
    Public Ne As Integer 'constant effective size over the history for all populations
    Public NTimePeriods As Integer 'number of time periods in the history

    Public TimePeriods() As Integer 'an array indicating the number of generations over which each time period occurs

    'time period is numbered 0..(NTimePeriods-1)
    'pops are numbered 0... (NPops_total-1)
    '(NTimePeriods-1 will be ancestral before the others)
    'POPULATION INDEX #       
    'collections of populations having a common ancestor at a particular point in time
    'time periods are numbered in contiguous order increasing back in time
    Public NPopsTotal As Integer 'number of populations in the history (counting both sampled pops and ancestral pops)
    Public AncestralPopulations As New Collection 'collection of Ancestral Populations (ancestral populations comprised of two or more descendent populations)

    'user defined
    Public u As Double 'mutation rate
    Public MutationModel As String 'identifier for the mutation_model to be simulated (for STRs the options are  K_IAM (Kimura's infinite allel) and K_SMM (Kimura's stepwise mutation model)

    Public NLoci As Integer
    Public SampleSizes() As Integer

    Public Structure AncestralPopulation
        Dim TimePeriod As Integer 'index 0 .. (NTimePeriods-1)
        Dim PopIndex As Integer
        Dim NDescendantPopulations As Integer
        Dim DescendantPopulations() As Integer
    End Structure

    ''' <summary>
    ''' Requires mmNPops to be a power of 2 and mmTimes to hold NTimePeriods - 1 period boundaries.
    ''' A leading 0 is added to the boundaries. Ancestors are numbered after the sampled demes, so
    ''' NPopsTotal = 2 * mmNPops - 1.
    ''' </summary>
    Public Sub MakeIsoHist_PerfectBifurcatingTree(ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmNLoci As Integer, ByVal mmNGenesPerSample As Integer, ByVal mmMutationModel As String, ByVal mmu As Double, ByVal ParamArray mmTimes() As Integer)
        'mmNPops: the number of populations in final generation; is currently must be a power of 2, and assumes each deme is sampled
        'mmTimes: (starts at 0) the number of generations/time at which each time period begins or ends (must be specifed by the caller

        'number of time periods is given by a doubling each generation
        Dim i, j, k As Integer
        ' The Double result is rounded on assignment to Integer. For example, 8 pops gives 4
        ' periods holding 8, 4, 2 and 1 populations.
        NTimePeriods = Math.Log(mmNPops) / Math.Log(2) + 1
        Dim NPopsInTimePeriod() As Integer = New Integer(NTimePeriods - 1) {}
        NPopsInTimePeriod(0) = mmNPops

        For i = 1 To NTimePeriods - 1
            NPopsInTimePeriod(i) = NPopsInTimePeriod(i - 1) / 2
        Next

        ' Moves every boundary up one slot so that period 0 starts at 0. For example, 8 pops with
        ' times (10, 20, 30) becomes (0, 10, 20, 30).
        ReDim Preserve mmTimes(0 To NTimePeriods - 1)
        For i = NTimePeriods - 1 To 1 Step -1
            mmTimes(i) = mmTimes(i - 1)
        Next
        mmTimes(0) = 0

        Dim NPopsInNextTimePeriod, StartIndexNextTimePeriod As Integer
        NPopsInNextTimePeriod = mmNPops
        StartIndexNextTimePeriod = 0

        Dim CurrentAncPop As New AncestralPopulation, NPops, d As Integer
        ' Each ancestor in period k takes the next two unused indices as its descendants. With 4
        ' pops: 4 = (0, 1), 5 = (2, 3), 6 = (4, 5).
        For k = 1 To NTimePeriods - 1
            For j = 1 To NPopsInTimePeriod(k)
                ' The structure is copied when it is added to the collection, but its array is a
                ' reference. Re-allocating the array here keeps each stored ancestor from sharing
                ' descendants with the next one.
                ReDim CurrentAncPop.DescendantPopulations(0 To 1)
                CurrentAncPop.PopIndex = NPopsInNextTimePeriod
                NPopsInNextTimePeriod += 1
                CurrentAncPop.TimePeriod = k
                CurrentAncPop.NDescendantPopulations = 2
                CurrentAncPop.DescendantPopulations(0) = StartIndexNextTimePeriod
                StartIndexNextTimePeriod += 1
                CurrentAncPop.DescendantPopulations(1) = StartIndexNextTimePeriod
                StartIndexNextTimePeriod += 1

                'add the ancestral pop to the collection AncestralPopulations
                AncestralPopulations.Add(CurrentAncPop)
            Next
        Next

        Dim SampleSizesTTT() As Integer = New Integer(mmNPops - 1) {}
        For d = 0 To mmNPops - 1
            SampleSizesTTT(d) = mmNGenesPerSample
        Next


        With Me
            .u = mmu
            .NLoci = mmNLoci
            .MutationModel = mmMutationModel
            .TimePeriods = mmTimes
            .NPopsTotal = 2 * mmNPops - 1
            .Ne = mmNe
            .NSamples = mmNPops
            .SampleSizes = SampleSizesTTT
        End With


    End Sub
    ''' <summary>
    ''' Builds a ladder tree. In each period one more population joins the running ancestor, so
    ''' NTimePeriods = mmNPops, with mmNPops - 1 ancestors and mmNPops - 1 time boundaries from the
    ''' caller.
    ''' </summary>
    Public Sub MakeIsoHist_PerfectLadderTree(ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmNLoci As Integer, ByVal mmN As Integer, ByVal mmMutationModel As String, ByVal mmu As Double, ByVal ParamArray mmTimes() As Integer)
        'mmNPops: the number of populations in final generation; assumes each deme is sampled
        'mmTimes: (starts at 0) the number of generations/time at which each time period begins or ends (must be specifed by the caller

        Dim i, j, k, NPopIndexTTT As Integer

        NTimePeriods = mmNPops
        Dim NPopsInTimePeriod() As Integer = New Integer(NTimePeriods - 1) {}
        NPopsInTimePeriod(0) = mmNPops

        For i = 1 To NTimePeriods - 1
            NPopsInTimePeriod(i) = NPopsInTimePeriod(i - 1) - 1
        Next

        ReDim Preserve mmTimes(0 To NTimePeriods - 1)
        For i = NTimePeriods - 1 To 1 Step -1
            mmTimes(i) = mmTimes(i - 1)
        Next
        mmTimes(0) = 0

        Dim CurrentAncPop As New AncestralPopulation, NPops, d As Integer
        For k = 1 To NTimePeriods - 1
            ReDim CurrentAncPop.DescendantPopulations(0 To 1)
            ' Ancestor k gets index mmNPops + k - 1. Its descendants are the previous ancestor (or
            ' the last sample when k = 1) and sample mmNPops - 1 - k. With 4 pops: 4 = (3, 2), 5 =
            ' (4, 1), 6 = (5, 0).
            NPopIndexTTT = mmNPops + k - 1
            CurrentAncPop.PopIndex = NPopIndexTTT
            CurrentAncPop.TimePeriod = k
            CurrentAncPop.NDescendantPopulations = 2
            CurrentAncPop.DescendantPopulations(0) = NPopIndexTTT - 1
            CurrentAncPop.DescendantPopulations(1) = NPopIndexTTT - 2 * k

            'add the ancestral pop to the collection AncestralPopulations
            AncestralPopulations.Add(CurrentAncPop)
        Next

        Dim SampleSizesTTT() As Integer = New Integer(mmNPops - 1) {}
        For d = 0 To mmNPops - 1
            SampleSizesTTT(d) = mmN
        Next


        With Me
            .u = mmu
            .NLoci = mmNLoci
            .MutationModel = mmMutationModel
            .TimePeriods = mmTimes
            .NPopsTotal = mmNPops + (mmNPops - 1)
            .Ne = mmNe
            .NSamples = mmNPops
            .SampleSizes = SampleSizesTTT
        End With


    End Sub
End Class
