Imports atcUtility
Imports MapWinUtility

''' <summary>
''' Holds one reach and constituent threshold, the history of trial BMP factors against the
''' resulting load or concentration, and estimates the next factor.
''' </summary>
Public Class clsLoadScenario

    Public Shared attAllLanduseId As Integer = 0

    Public attReach As clsReach
    Public attConstituent As String
    Public attThreshold As Double
    Public attLockedLanduseIDs As atcCollection 'Landuses that we have already determined are good with the current BMP
    Public attBMPRacActive As Double 'increment the current BMP by BMPRACActive if the BMP model is not complete for the current range of pct area bmp.
    Public attBMPRacPeek As Double  'increment the current BMP by BMPRACPeek if we get to the BMP max or past the constituent max
    Public Property IsTargeted As Boolean 'Whether or not this scenario reduces loading of the threshold's constituent

    Public attDataSourceName As String
    Public attDatasetId As Integer
    Public attLanduses As atcCollection
    Public attIncludeAllLanduses As Boolean
    Public attBMPRACMax As Double
    Public attTolerance As Double 'The percent of the Threshold that the value must be under to be a solution
    Public attPointSourceDataSource As String
    Public attPointSourceDataId As Integer 'The wdm location id number that represents the reference dataset for the constituent
    Public attPointSourceDataLabel As String 'The constituent label for the reference dataset
    Public attPointSourceMFact0 As Double 'The point source load at 0% BMP
    Public attLogTransform As Boolean
    Public attFlowRange As FlowRange
    Public attApplyPointSourceReduction As Boolean = False

    Private pIsBMPOverApplied As Boolean
    Private pIsInViolation As Boolean
    Public attSaveLastChangeOnly As Boolean
    Public attBMPHistory As atcCollection '<int, BmpEffect> key is the trial number
    Public attBMPStart As BmpEffect 'The BMP value and expected load when the prayer algorithm starts
#Region "Properties"
    ''' <summary>
    ''' Reads the newest trial.
    ''' </summary>
    Public ReadOnly Property LoadConc As Double
        Get
            Dim lindex As Integer = attBMPHistory.Count - 1
            Return CType(attBMPHistory.ItemByIndex(lindex), BmpEffect).attLoadConc
        End Get
    End Property
    Public ReadOnly Property IsPointSource As Boolean
        Get
            If attPointSourceDataId > 0 AndAlso Not String.IsNullOrEmpty(attPointSourceDataLabel) AndAlso Not String.IsNullOrEmpty(attPointSourceDataSource) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' A negative threshold or empty history reports no violation. For DO and DOX the violation is
    ''' a value below the threshold, and for the rest a value above it. Within 0.0001 of the
    ''' threshold always counts as compliant.
    ''' </summary>
    Public ReadOnly Property IsInViolation(Optional ByVal aTrialNumber As Integer = -1) As Boolean
        Get
            If attThreshold < 0 Or attBMPHistory.Count = 0 Then
                pIsInViolation = False
            Else
                Dim lCurrentBMP As BmpEffect = Nothing

                ' Only positive trial numbers are looked up by key, so trial 0 cannot be selected
                ' and resolves to the newest entry, as does a missing key.
                If aTrialNumber > 0 Then
                    lCurrentBMP = attBMPHistory.ItemByKey(aTrialNumber)
                Else
                    lCurrentBMP = attBMPHistory.ItemByIndex(attBMPHistory.Count - 1)
                End If
                If lCurrentBMP Is Nothing Then
                    lCurrentBMP = attBMPHistory.ItemByIndex(attBMPHistory.Count - 1)
                End If

                Dim lViolation As Boolean
                If attConstituent.ToUpper = "DO" OrElse attConstituent.ToUpper = "DOX" Then
                    If Math.Abs(lCurrentBMP.attLoadConc - attThreshold) < 0.0001 Then
                        lViolation = False
                    Else
                        lViolation = lCurrentBMP.attLoadConc < attThreshold
                    End If
                Else
                    If Math.Abs(lCurrentBMP.attLoadConc - attThreshold) < 0.0001 Then
                        lViolation = False
                    Else
                        lViolation = lCurrentBMP.attLoadConc > attThreshold
                    End If
                End If
                If lViolation Then
                    pIsInViolation = True
                Else
                    pIsInViolation = False
                End If
            End If
            Return pIsInViolation
        End Get
    End Property
    ''' <summary>
    ''' The violation test at a trial number, as IsInViolation; -1 means the newest trial.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal aTrialNumber As Integer) As Boolean
        Get
            Return IsInViolation(aTrialNumber)
        End Get
    End Property
    Public ReadOnly Property IsBMPOverApplied(Optional ByVal aTrialNumber As Integer = -1) As Boolean
        Get
            Dim lFirstBMP As BmpEffect = attBMPHistory.ItemByIndex(0)
            ' When the baseline trial is already at or below the threshold, the scenario is never
            ' over-applied.
            If lFirstBMP IsNot Nothing AndAlso lFirstBMP.attLoadConc <= attThreshold Then
                'Catch any situation where the starting load is less than the target
                pIsBMPOverApplied = False
                Return pIsBMPOverApplied
            End If

            If IsInViolation(aTrialNumber) = True Then
                'BMP is Not over applied, simply incremented to its maximum.
                'when the current threshold of the model is achieved, then we consider the BMP to be over applied.
                'this Or going further than the solution in the same direction.
                pIsBMPOverApplied = False
            Else
                Dim lCurrentBMP As BmpEffect = Nothing
                If aTrialNumber > 0 Then
                    lCurrentBMP = attBMPHistory.ItemByKey(aTrialNumber)
                Else
                    lCurrentBMP = attBMPHistory.ItemByIndex(attBMPHistory.Count - 1)
                End If
                If lCurrentBMP Is Nothing Then
                    lCurrentBMP = attBMPHistory.ItemByIndex(attBMPHistory.Count - 1)
                End If

                ' The absolute gap is compared directly with attTolerance, and a factor of 0
                ' cannot be over-applied because it cannot go lower.
                If Math.Abs(attThreshold - lCurrentBMP.attLoadConc) > attTolerance Then
                    'There is still room to improve
                    If lCurrentBMP.attBMPFactor = 0 Then
                        'Cannot reduce the BMP further.
                        pIsBMPOverApplied = False
                    Else
                        pIsBMPOverApplied = True
                    End If
                Else
                    'Solution was found. This may be too much BMP, but is in solution.
                    pIsBMPOverApplied = False
                End If
            End If
            Return pIsBMPOverApplied
        End Get
    End Property

    '''<summary> Whether or not the BMP is at its max </summary>  
    Public ReadOnly Property IsBMPatMax(Optional ByVal aTrialNumber As Integer = -1) As Boolean
        Get
            Dim lIsBMPAtMax As Boolean = True
            ' An untargeted scenario always reports being at the maximum; an empty history counts
            ' as factor 0.
            If IsTargeted Then
                Dim lCurrentBMP As Double
                If aTrialNumber > 0 Then
                    lCurrentBMP = CType(attBMPHistory.ItemByKey(aTrialNumber), BmpEffect).attBMPFactor
                Else
                    Dim lIndex As Integer = attBMPHistory.Count - 1
                    If lIndex >= 0 Then
                        lCurrentBMP = CType(attBMPHistory.ItemByIndex(lIndex), BmpEffect).attBMPFactor
                    Else
                        lCurrentBMP = 0
                    End If
                End If
                If lCurrentBMP < attBMPRACMax Then lIsBMPAtMax = False
            End If
            Return lIsBMPAtMax
        End Get
    End Property
#End Region

    Public Sub New(Optional ByVal aSaveLastChangeOnly As Boolean = True)
        attSaveLastChangeOnly = aSaveLastChangeOnly
        ' The collections are created here, and Clear sets the history to Nothing.
        If attBMPHistory Is Nothing Then attBMPHistory = New atcCollection
        If attLanduses Is Nothing Then attLanduses = New atcCollection
        If attLockedLanduseIDs Is Nothing Then attLockedLanduseIDs = New atcCollection
    End Sub

    Public Sub RecordBMPEffect(ByVal aTrialNumber As Integer, ByVal aBMPFactor As Double, ByVal aConcentration As Double)
        Dim lBMP As BmpEffect = attBMPHistory.ItemByKey(aTrialNumber)

        If lBMP Is Nothing Then
            If aTrialNumber = 0 Then
                attBMPHistory.Add(aTrialNumber, New BmpEffect(aBMPFactor, aConcentration))
            ElseIf aTrialNumber > 0 Then

                ' When only the last change is kept, the newest entry is replaced but index 0, the
                ' baseline, is never removed, so history holds at most the baseline plus one
                ' trial.
                If attSaveLastChangeOnly Then
                    'Remove only the last item added to the history
                    Dim lIndex As Integer = attBMPHistory.Count - 1
                    If lIndex >= 1 Then
                        attBMPHistory.RemoveAt(lIndex)
                    End If
                End If
                attBMPHistory.Add(aTrialNumber, New BmpEffect(aBMPFactor, aConcentration))
            End If
        Else
            'Unexpected condition:
            'A trial number in the prayer solution is being reused.
            attBMPHistory.ItemByKey(aTrialNumber).attLoadConc = aConcentration 'Assume that the bmp factor is the same.
        End If

    End Sub

    ''' <summary>
    ''' Returns the first entry after the baseline whose factor matches attBMPStart within 0.0001,
    ''' or -99 when there is no match or attBMPStart is unset.
    ''' </summary>
    Private Function BMPStartIndex() As Integer
        Dim lStartIndex As Integer = -99
        'Find the first history item that was tested at the new BMP factor
        If attBMPStart IsNot Nothing Then
            For lHistoryIndex As Integer = 1 To attBMPHistory.Count - 1
                Dim lBMPi As BmpEffect = attBMPHistory.ItemByIndex(lHistoryIndex)
                If Math.Abs(lBMPi.attBMPFactor - attBMPStart.attBMPFactor) < 0.0001 Then
                    lStartIndex = lHistoryIndex
                    Exit For
                End If
            Next
        End If
        Return lStartIndex
    End Function

    ''' <summary> if active, revised so it relies on the load violation instead of the load concentration. </summary>  
    Public Function BMPRACReg() As Double
        ' Returns 0 when the scenario is compliant and not over-applied; an untargeted or
        ' negative-threshold scenario gets a step only when it is over-applied.
        If (IsTargeted AndAlso IsInViolation AndAlso attThreshold >= 0) OrElse IsBMPOverApplied Then
            'optimum solution not found yet. use the BMPRac.
        Else
            Return 0 'optimum solution already reached
        End If

        ' A DO scenario keeps its factor, since raising the BMP is not iterated here.
        If attConstituent.ToUpper = "DO" OrElse attConstituent.ToUpper = "DOX" Then
            'For DO there is no need to iterate. The BMP setting will stay at its max
            Return 0
        End If

        Dim lBMPi0 As BmpEffect = attBMPHistory.ItemByIndex(0) 'the initial state with, specific load in the reach and 0 BMP applied beyond need for reduction
        Dim lLastBMP As BmpEffect = attBMPHistory.ItemByIndex(attBMPHistory.Count - 1)
        ' Positive when the newest load is above the threshold.
        Dim lDeltaBMP As Double = lLastBMP.attLoadConc - attThreshold

        Dim lx As Double()
        Dim ly As Double()

        lx = {0, 0}
        ly = {0, 0}


        Dim lPriorBMP As BmpEffect = Nothing
        Dim lPriorBMPStartIndex As Integer = -99
        Dim lSecondToPriorBMP As BmpEffect = Nothing
        Dim lSecondToPriorBMPStartIndex As Integer = -99

        lPriorBMPStartIndex = BMPStartIndex()

        If IsInViolation Then
            If IsBMPatMax Then
                Return attBMPRACMax
            Else
                ' An unmatched start gives -99, which makes this difference large, so this simple
                ' step runs only when attBMPStart is unset or was matched fewer than three trials
                ' ago.
                If attBMPStart Is Nothing OrElse
                    attBMPHistory.Count - 1 - lPriorBMPStartIndex < 3 Then
                    'The prayer procedure was not used or has only just started.
                    Dim lLoadConcChangePct As Double = lDeltaBMP / lLastBMP.attLoadConc
                    Dim lNewBMP As Double = lLastBMP.attBMPFactor + lLoadConcChangePct
                    If lNewBMP > attBMPRACMax Then
                        'Try to avoid getting stuck
                        If lLoadConcChangePct >= 1 Then lLoadConcChangePct = 0.95
                        ' Moves only part of the remaining distance to the maximum, capped at 95%:
                        ' factor 0.8, max 1, fraction 0.3 gives 0.86.
                        lNewBMP = lLastBMP.attBMPFactor + (attBMPRACMax - lLastBMP.attBMPFactor) * lLoadConcChangePct
                    End If
                    lNewBMP = BMPRacAdjustedByArea(lNewBMP)
                    Return lNewBMP
                Else
                    'Let the prayer continue with corrective adjustments
                    Dim lNewBMP As Double

                    Dim lInflectionBMP As BmpEffect()
                    'Try to use a triangle of BMP scenarios that crosses the threshold. 
                    Dim lOscillationFrequency As Integer = -99
                    If attConstituent.ToUpper.Contains("CBOD") Then
                        ' The oscillation check needs at least 20 trials since the start trial.
                        If attBMPHistory.Count - 1 - lPriorBMPStartIndex >= 20 Then _
                            lOscillationFrequency = OscillationFrequency(True)
                        If lOscillationFrequency > 0 Then
                            ' The seed is the history count, so the same history length always
                            ' gives the same offset, which lies in [0, 0.01).
                            Dim lRandomNumberGenerator As New Random(attBMPHistory.Count)
                            Dim lRandomOffSet As Double = lRandomNumberGenerator.NextDouble / 100
                            ' Breaks a detected cycle by stepping 0.1 plus the offset above the
                            ' newest factor.
                            lNewBMP = attBMPHistory.ItemByIndex(attBMPHistory.Count - 1).attBMPFactor + 0.1 + lRandomOffSet
                            If lNewBMP < 0 Then
                                lNewBMP = 0
                            ElseIf lNewBMP > attBMPRACMax Then
                                lNewBMP = attBMPRACMax
                            End If
                            lNewBMP = BMPRacAdjustedByArea(lNewBMP)
                            Return lNewBMP
                        Else
                            lInflectionBMP = FindInflection()
                        End If
                    Else
                        lInflectionBMP = {Nothing, Nothing, Nothing}
                    End If
                    If lInflectionBMP(0) Is Nothing OrElse lInflectionBMP(1) Is Nothing OrElse lInflectionBMP(2) Is Nothing Then
                        lSecondToPriorBMP = attBMPHistory.ItemByIndex(attBMPHistory.Count - 2)
                        lx(0) = lSecondToPriorBMP.attBMPFactor
                        ly(0) = lSecondToPriorBMP.attLoadConc

                        lx(1) = lLastBMP.attBMPFactor
                        ly(1) = lLastBMP.attLoadConc
                        lNewBMP = clsUtil.GetChangePct(lx, ly, attThreshold)
                        If Double.IsNaN(lNewBMP) OrElse Double.IsInfinity(lNewBMP) Then
                            Dim lFoundC2 As Boolean = False
                            ' Looks back, no further than the start index, for an earlier trial
                            ' whose factor differs from the last by more than 0.001, so the two
                            ' points are not at the same factor.
                            For lHistoryIndex As Integer = attBMPHistory.Count - 3 To lPriorBMPStartIndex Step -1
                                lSecondToPriorBMP = attBMPHistory.ItemByIndex(lHistoryIndex)
                                If Math.Abs(lSecondToPriorBMP.attBMPFactor - lLastBMP.attBMPFactor) > 0.001 Then
                                    lx(0) = lSecondToPriorBMP.attBMPFactor
                                    ly(0) = lSecondToPriorBMP.attLoadConc
                                    lFoundC2 = True
                                    Exit For
                                End If
                            Next

                            Dim lErrorCode As String = "Bad BMPRac:V"
                            If lFoundC2 Then
                                lNewBMP = clsUtil.GetChangePct(lx, ly, attThreshold)

                                If Double.IsNaN(lNewBMP) OrElse Double.IsInfinity(lNewBMP) Then
                                    lErrorCode = lErrorCode & " again"
                                End If
                            End If

                            Dim lDeltaLoadConc = lLastBMP.attLoadConc - attThreshold
                            If Double.IsNaN(lNewBMP) OrElse Double.IsInfinity(lNewBMP) Then
                                Logger.Dbg(lErrorCode & "@History" & attBMPHistory.Count.ToString & ": Rch:" & attReach.attId & ":" & attConstituent)
                                ' With no usable estimate, the factor is nudged up by 0.001 so the
                                ' next trial still differs from the last.
                                lNewBMP = lLastBMP.attBMPFactor + 0.001
                            ElseIf lDeltaLoadConc > lNewBMP - lLastBMP.attBMPFactor Then
                                lNewBMP = lLastBMP.attBMPFactor + lDeltaLoadConc
                            End If
                        End If
                    Else
                        Dim lx2(2) As Double
                        Dim ly2(2) As Double
                        For iBMP As Integer = 0 To 2
                            lx2(iBMP) = lInflectionBMP(iBMP).attBMPFactor
                            ly2(iBMP) = lInflectionBMP(iBMP).attLoadConc
                        Next
                        lNewBMP = clsUtil.GetChangePct(lx2, ly2, attThreshold)
                        If Double.IsNaN(lNewBMP) OrElse Double.IsInfinity(lNewBMP) Then
                            ' Falls back to a 2% increase over the last factor.
                            lNewBMP = lLastBMP.attBMPFactor * 1.02
                        End If
                    End If
                    ' Clamped to [0, attBMPRACMax] before the area adjustment, which divides again
                    ' and can push the value up to the maximum.
                    If lNewBMP < 0 Then
                        lNewBMP = 0
                    ElseIf lNewBMP > attBMPRACMax Then
                        lNewBMP = attBMPRACMax
                    End If
                    lNewBMP = BMPRacAdjustedByArea(lNewBMP)
                    Return lNewBMP
                End If
            End If
        Else
            If IsBMPOverApplied Then
                If attBMPHistory.Count - 1 - lPriorBMPStartIndex = 1 Then
                    'The first step applied too much BMP. The next trial reduces the BMP
                    Dim lDeltaBMP2 As Double = Math.Abs(lDeltaBMP) / attThreshold
                    Dim lNewBMP2 As Double = lLastBMP.attBMPFactor - lDeltaBMP2
                    If lNewBMP2 < 0 Then lNewBMP2 = lLastBMP.attBMPFactor * 0.5
                    lNewBMP2 = BMPRacAdjustedByArea(lNewBMP2)
                    Return lNewBMP2
                Else
                    Dim lInflectionBMP As BmpEffect()
                    If attConstituent.ToUpper.Contains("CBOD") Then
                        lInflectionBMP = FindInflection()
                    Else
                        lInflectionBMP = {Nothing, Nothing, Nothing}
                    End If
                    Dim lNewBMP As Double
                    If lInflectionBMP(0) Is Nothing OrElse lInflectionBMP(1) Is Nothing OrElse lInflectionBMP(2) Is Nothing Then
                        lSecondToPriorBMP = attBMPHistory.ItemByIndex(attBMPHistory.Count - 2)
                        lx(0) = lSecondToPriorBMP.attBMPFactor
                        ly(0) = lSecondToPriorBMP.attLoadConc

                        lx(1) = lLastBMP.attBMPFactor
                        ly(1) = lLastBMP.attLoadConc
                        lNewBMP = clsUtil.GetChangePct(lx, ly, attThreshold)
                        If Double.IsNaN(lNewBMP) OrElse Double.IsInfinity(lNewBMP) Then
                            Dim lFoundC2 As Boolean = False
                            For lHistoryIndex As Integer = attBMPHistory.Count - 3 To lPriorBMPStartIndex Step -1
                                lSecondToPriorBMP = attBMPHistory.ItemByIndex(lHistoryIndex)
                                If Math.Abs(lSecondToPriorBMP.attBMPFactor - lLastBMP.attBMPFactor) > 0.001 Then
                                    lx(0) = lSecondToPriorBMP.attBMPFactor
                                    ly(0) = lSecondToPriorBMP.attLoadConc
                                    lFoundC2 = True
                                    Exit For
                                End If
                            Next

                            Dim lErrorCode As String = "Bad BMPRac:O"
                            If lFoundC2 Then
                                lNewBMP = clsUtil.GetChangePct(lx, ly, attThreshold)

                                If Double.IsNaN(lNewBMP) OrElse Double.IsInfinity(lNewBMP) Then
                                    lErrorCode = lErrorCode & " again"
                                End If
                            End If

                            Dim lDeltaLoadConc = attThreshold - lLastBMP.attLoadConc
                            If Double.IsNaN(lNewBMP) OrElse Double.IsInfinity(lNewBMP) Then
                                Logger.Dbg(lErrorCode & "@History" & attBMPHistory.Count.ToString & ": Rch:" & attReach.attId & ":" & attConstituent)
                                ' Mirrors the violation branch: nudge down 0.001, or step down by
                                ' at least the shortfall.
                                lNewBMP = lLastBMP.attBMPFactor - 0.001
                            ElseIf lDeltaLoadConc > lLastBMP.attBMPFactor - lNewBMP Then
                                lNewBMP = lLastBMP.attBMPFactor - lDeltaLoadConc
                            End If
                        End If
                    Else
                        Dim lx2(2) As Double
                        Dim ly2(2) As Double
                        For iBMP As Integer = 0 To 2
                            lx2(iBMP) = lInflectionBMP(iBMP).attBMPFactor
                            ly2(iBMP) = lInflectionBMP(iBMP).attLoadConc
                        Next
                        lNewBMP = clsUtil.GetChangePct(lx2, ly2, attThreshold)
                        If Double.IsNaN(lNewBMP) OrElse Double.IsInfinity(lNewBMP) Then
                            ' Falls back to a 2% decrease from the last factor.
                            lNewBMP = lLastBMP.attBMPFactor * 0.98
                        End If
                    End If
                    If lNewBMP < 0 Then
                        lNewBMP = 0
                    ElseIf lNewBMP > attBMPRACMax Then
                        lNewBMP = attBMPRACMax
                    End If
                    lNewBMP = BMPRacAdjustedByArea(lNewBMP)
                    Return lNewBMP
                End If
            Else
                'we should never get here
            End If
        End If
    End Function
    ''' <summary> Returns the amount of bmp racs it took to reach the last value in the bmp history 
    ''' <param name='aDetectLastRepeat'>Detect if there has been one repeat of that cycle </param></summary>  
    Private Function OscillationFrequency(Optional ByVal aDetectLastRepeat As Boolean = False) As Integer
        Dim lOscillationFrequency As Integer = -99
        Dim lPossibleFrequencies() As Integer = {2, 3, 4}
        Dim lPriorBMPStartIndex As Integer = BMPStartIndex()
        If lPriorBMPStartIndex > 0 Then
            For i As Integer = 0 To lPossibleFrequencies.Count - 1
                Dim iFreq As Integer = lPossibleFrequencies(i)
                Dim lMaxTrailLength As Integer = iFreq * 5
                If lMaxTrailLength > attBMPHistory.Count - 1 - lPriorBMPStartIndex _
                    Then lMaxTrailLength = attBMPHistory.Count - 1 - lPriorBMPStartIndex
                ' VB "/" divides as Double and the Integer assignment rounds to even, so with a
                ' 5-cycle trail this is always 5; a shorter trail, e.g. 7 entries at frequency 2,
                ' gives 7/2 = 3.5, which rounds to 4.
                Dim lTrailCycles As Integer = lMaxTrailLength / iFreq
                ' The phase comes from the absolute index of the newest entry, so only entries an
                ' exact multiple of iFreq back from it are compared below.
                Dim lTrailRemainder As Integer = (attBMPHistory.Count - 1) Mod iFreq
                Dim lCandidateLightBMP As BmpEffect = attBMPHistory.ItemByIndex(attBMPHistory.Count - 1)
                Dim lKeepCandidateBMP As Double = lCandidateLightBMP.attBMPFactor
                Dim lRepeats As Integer = 0
                Dim lRepeatedLastCycle As Boolean = False
                For lHistoryIndex As Integer = attBMPHistory.Count - 2 To attBMPHistory.Count - 1 - lMaxTrailLength Step -1
                    If lHistoryIndex Mod iFreq = lTrailRemainder Then
                        lCandidateLightBMP = attBMPHistory.ItemByIndex(lHistoryIndex)
                        If Math.Abs(lCandidateLightBMP.attBMPFactor - lKeepCandidateBMP) < 0.001 Then
                            lRepeats += 1
                            If Math.Abs(attBMPHistory.Count - 1 - lHistoryIndex) = iFreq Then
                                lRepeatedLastCycle = True
                            End If
                        End If
                    End If
                Next
                ' Frequency iFreq counts as oscillating when more than half of the trail cycles
                ' land on the newest factor, e.g. 3 repeats out of 5 cycles is 0.6.
                Dim lRepeatPct As Double = lRepeats * 1.0 / lTrailCycles
                If lRepeatPct > 0.5 Then
                    'this may be a repeating state
                    If aDetectLastRepeat AndAlso lRepeatedLastCycle = False Then
                        'This frequency returned a value but the current state has not yet repeated to be an error state.
                        'Keep looking for possible repeats that could lead to an error condition
                    Else
                        lOscillationFrequency = iFreq
                        Exit For
                    End If
                End If
            Next
        Else
            ' BMPStartIndex is either at least 1 or -99 here, so this returns -99 when no start
            ' trial matched.
            Return lPriorBMPStartIndex
        End If
        Return lOscillationFrequency
    End Function

    ''' <summary> search the top 3 loadconc for the point of inflexion. returns {a, b, c} where b is the peak or valley </summary>  
    Private Function FindInflection() As BmpEffect()
        Dim lc1 As BmpEffect = attBMPHistory.ItemByIndex(attBMPHistory.Count - 1)
        Dim lc2 As BmpEffect = attBMPHistory.ItemByIndex(attBMPHistory.Count - 2)
        Dim lHasInflection As Boolean = False
        ' An inflection is searched for only when the last two trials moved load and factor in the
        ' same direction, i.e. more BMP raised the load or less BMP lowered it.
        If (lc1.attBMPFactor - lc2.attBMPFactor) > 0 AndAlso (lc1.attLoadConc - lc2.attLoadConc) > 0 Then
            lHasInflection = True
        ElseIf (lc1.attBMPFactor - lc2.attBMPFactor) < 0 AndAlso (lc1.attLoadConc - lc2.attLoadConc) < 0 Then
            lHasInflection = True
        End If

        Dim lInflectionBMP() As BmpEffect = {Nothing, Nothing, Nothing}
        If lHasInflection Then
            ' Slides a three-trial window back through history and stops at the first window where
            ' the factor is strictly monotone and the load moves strictly the opposite way.
            For k As Integer = attBMPHistory.Count - 2 To 0 Step -1
                If k >= 0 Then lInflectionBMP(2) = attBMPHistory.ItemByIndex(k)
                If k - 1 >= 0 Then
                    lInflectionBMP(1) = attBMPHistory.ItemByIndex(k - 1)
                Else
                    lInflectionBMP(1) = Nothing
                    Exit For
                End If
                If k - 2 >= 0 Then
                    lInflectionBMP(0) = attBMPHistory.ItemByIndex(k - 2)
                Else
                    lInflectionBMP(0) = Nothing
                    Exit For
                End If

                If lInflectionBMP(0).attBMPFactor > lInflectionBMP(1).attBMPFactor AndAlso lInflectionBMP(1).attBMPFactor > lInflectionBMP(2).attBMPFactor Then
                    If lInflectionBMP(0).attLoadConc < lInflectionBMP(1).attLoadConc AndAlso lInflectionBMP(1).attLoadConc < lInflectionBMP(2).attLoadConc Then
                        Exit For
                    End If
                ElseIf lInflectionBMP(0).attBMPFactor < lInflectionBMP(1).attBMPFactor AndAlso lInflectionBMP(1).attBMPFactor < lInflectionBMP(2).attBMPFactor Then
                    If lInflectionBMP(0).attLoadConc > lInflectionBMP(1).attLoadConc AndAlso lInflectionBMP(1).attLoadConc > lInflectionBMP(2).attLoadConc Then
                        Exit For
                    End If
                End If
            Next
        End If
        Return lInflectionBMP
    End Function

    ''' <summary>Based on a linear relationship of the prior MFactor2 and MFactor1.</summary>
    '''<remarks>This was score = (x2 - x1) / (y2 - y1) * Delta(y) * pct
    ''' BMPPctArea is like a BMP efficiency. Sometimes a small BMP is applied to a high area.
    ''' When the area is small and inactive, the pct area is always 100. However, there is no way
    ''' to suggest that we need 1000% or 0.1% of the BMP to come to solution.
    ''' </remarks>
    Public Function BMPRAC() As Double
        ' Same gate as BMPRACReg: 0 unless in violation and targeted with a non-negative
        ' threshold, or over-applied.
        If (Not (IsTargeted = True AndAlso IsInViolation AndAlso attThreshold >= 0) _
            AndAlso IsBMPOverApplied = False) Then Return 0

        Dim lFirstBMP As BmpEffect = Me.attBMPHistory.ItemByIndex(0) 'the initial state with BMP at 0.
        Dim lLastBMP As BmpEffect = Me.attBMPHistory.ItemByIndex(Me.attBMPHistory.Count - 1)
        Dim lBMPFact = lLastBMP.attBMPFactor
        Dim lLoadConc = lLastBMP.attLoadConc
        Dim lDeltaBMP As Double = lLoadConc - attThreshold
        ' The target band is the threshold ±10%, e.g. 9 to 11 for a threshold of 10.
        Dim lAllowedTolerance As Double = attThreshold * 0.1

        Dim lIsTargetLoadConc As Boolean = False
        If lLoadConc >= attThreshold - lAllowedTolerance AndAlso lLoadConc <= attThreshold + lAllowedTolerance Then _
         lIsTargetLoadConc = True

        ' This branch needs full history, at least three trials and a positive attBMPRacActive;
        ' outside the cases below lNewMFact stays 0.
        If attSaveLastChangeOnly = False AndAlso attBMPHistory.Count >= 3 AndAlso attBMPRacActive > 0 Then
            'Estimate score based on BMPRACActive.
            Dim lSecondToLastBMP As BmpEffect = Me.attBMPHistory.ItemByIndex(attBMPHistory.Count - 2)
            Dim lSecondToLastBMPLoadConc = lSecondToLastBMP.attLoadConc
            Dim lSecondTOLastBMPfactor = lSecondToLastBMP.attBMPFactor
            Dim lDeltaBMPFact = lBMPFact - lSecondTOLastBMPfactor
            Dim lDeltaLoadConc = lLoadConc - lSecondToLastBMPLoadConc

            Dim lNewMFact As Double = 0
            'if bmpfact was increased too much and the load conc has stayed at the same value
            'if the goal is already met based and a small change in BMP would result in a load violation (is many of the SCS).. 

            If Math.Abs(lBMPFact - attBMPRACMax) < 0.001 Then
                ' At the maximum with an unchanged load, the factor stays at the maximum.
                If Math.Abs(lDeltaLoadConc) < 0.0001 Then
                    lNewMFact = attBMPRACMax
                End If
            ElseIf lIsTargetLoadConc Then
                If lDeltaBMP > 0 AndAlso ((lDeltaBMP - 0 < 0.000001) OrElse (Math.Abs(lDeltaBMPFact) < 0.000001) OrElse (Math.Abs(lDeltaLoadConc) < 0.000001)) Then
                    ' When the last two trials give no usable slope or the excess is tiny, the
                    ' step is the smaller of the excess and the last factor change.
                    lNewMFact = lBMPFact + Math.Min(lDeltaBMP, Math.Abs(lDeltaBMPFact))
                ElseIf lDeltaBMP > 0 Then
                    ' Secant step: excess 0.5, load change -1 and factor change 0.2 give |-0.1|,
                    ' so the factor rises by 0.1.
                    lNewMFact = (lDeltaBMP / lDeltaLoadConc) * lDeltaBMPFact
                    lNewMFact = lBMPFact + Math.Abs(lNewMFact)
                ElseIf lDeltaBMP < 0 AndAlso (((Math.Abs(lDeltaBMP) - 0) < 0.000001) OrElse (Math.Abs(lDeltaBMPFact) < 0.000001) OrElse (Math.Abs(lDeltaLoadConc) < 0.000001)) Then
                    lNewMFact = lBMPFact - Math.Min(Math.Abs(lDeltaBMP), Math.Abs(lDeltaBMPFact))
                ElseIf lDeltaBMP < 0 Then
                    lNewMFact = (lDeltaBMP / lDeltaLoadConc) * lDeltaBMPFact
                    lNewMFact = lBMPFact - Math.Abs(lNewMFact)
                Else
                    lNewMFact = 0.0
                End If
                ' An overshoot goes halfway to the maximum, and a negative result becomes 95% of
                ' the current factor.
                If lNewMFact > attBMPRACMax Then
                    lNewMFact = lBMPFact + (attBMPRACMax - lBMPFact) * 0.5
                ElseIf lNewMFact < 0 Then
                    lNewMFact = lBMPFact * 0.95
                End If
            End If

            Dim lPctarea As Double = BMPPctArea()

            ' Dividing by the area weight enlarges the step when only part of the area takes the
            ' BMP, e.g. 0.3 / 0.6 = 0.5.
            lNewMFact = lNewMFact / lPctarea
            If lNewMFact > attBMPRACMax OrElse (Math.Abs(lNewMFact - attBMPRACMax) < 0.0001) Then
                lNewMFact = attBMPRACMax
            End If
            Return lNewMFact
        End If

        ' Returns 0 rather than the current factor when the load is within 0.0001 of the
        ' threshold.
        If Math.Abs(lDeltaBMP - 0.0) < 0.0001 Then 'If the deltaBMP is very close then accept it
            Return 0.0
        ElseIf lDeltaBMP < 0 Then
            If Math.Abs(lDeltaBMP) > attTolerance Then
                Dim lFirstLoadConc = lFirstBMP.attLoadConc
                Dim lDeltaFirstLoadConc = lFirstLoadConc - lLoadConc
                If attBMPStart IsNot Nothing Then
                    lDeltaFirstLoadConc = attBMPStart.attLoadConc - lLoadConc
                End If
                Dim lDeltaThresholdLoadConc = attThreshold - lLoadConc
                ' The shortfall is taken as a share of the load drop since the start: start 15,
                ' load 8 and threshold 10 give 2/7 ≈ 0.286, so factor 0.6 becomes about 0.314.
                Dim lPctDelta As Double = lDeltaThresholdLoadConc / lDeltaFirstLoadConc
                If lPctDelta > 1 Then lPctDelta = 0.95
                Dim lNewBMP As Double = lBMPFact - lPctDelta 'absolute change
                If lNewBMP > attBMPRACMax Then
                    lNewBMP = attBMPRACMax
                ElseIf lNewBMP < 0 Then
                    ' If that goes negative, the share is recomputed against a target of the
                    ' threshold minus attTolerance.
                    Dim lNewTestLoadConc = attThreshold - attTolerance - lLoadConc
                    Dim lNewPctDelta = lNewTestLoadConc / lDeltaThresholdLoadConc
                    lNewBMP = lBMPFact - lNewPctDelta
                    'if the bmp is less than 0, go by 5%
                    If lNewBMP < 0.0 Then
                        lNewBMP = lBMPFact * 0.95
                    End If
                ElseIf lNewBMP - 0 < 0.000001 Then
                    lNewBMP = lBMPFact * 0.95
                End If
                Dim lPctarea As Double = BMPPctArea()
                lNewBMP = lNewBMP / lPctarea

                If lNewBMP > attBMPRACMax OrElse (Math.Abs(lNewBMP - attBMPRACMax) < 0.0001) Then
                    lNewBMP = attBMPRACMax
                End If
                Return lNewBMP
            Else
                ' Under the threshold but within tolerance, the current factor is kept.
                Return lBMPFact
            End If
        Else
            'if the load conc was reduced (deltaBMP < 0) then reduce the bmp, or  increase it to pctArea
            'Calculate by the total BMP and area and return pctarea applied
            Dim lPctOfBMP As Double = lDeltaBMP / lLoadConc
            'if initBMPStart is set to 0, then use the starting value
            If Math.Abs(lFirstBMP.attLoadConc - lLoadConc) > 0.0001 Then
                If attBMPStart Is Nothing Then
                Else
                    If lPctOfBMP > 0.001 AndAlso attBMPRacActive > 0 Then
                        ' Scales the excess against the start trial's excess: start 14, threshold
                        ' 10 and load 12 give 2/4 = 0.5.
                        lPctOfBMP = lDeltaBMP / (attBMPStart.attLoadConc - attThreshold)
                    End If
                End If
            End If

            If lBMPFact >= 0 Then
                If lBMPFact < attBMPRACMax AndAlso (lPctOfBMP + lBMPFact) > attBMPRACMax Then
                    ' From here lPctOfBMP holds an absolute factor, halfway from the current
                    ' factor to the maximum.
                    lPctOfBMP = lBMPFact + (attBMPRACMax - lBMPFact) * 0.5

                    'Don't' use small movements on the last bmpfactor.
                    If attBMPStart IsNot Nothing AndAlso attBMPHistory.Count > 10 Then
                        Dim lHistoryIndex As Integer
                        ' If no entry matches the start load, the loop ends with lHistoryIndex =
                        ' -1, so the whole history counts as trials since the start.
                        For lHistoryIndex = attBMPHistory.Count - 1 To 0 Step -1
                            If Math.Abs(attBMPHistory.ItemByIndex(lHistoryIndex).attLoadConc - attBMPStart.attLoadConc) < 0.0001 Then Exit For
                        Next
                        ' After more than 5 trials since the start load and within 0.01 of the
                        ' maximum, the factor jumps straight to the maximum.
                        If attBMPHistory.Count - 1 - lHistoryIndex > 5 AndAlso (attBMPRACMax - lBMPFact) < 0.01 Then
                            lPctOfBMP = attBMPRACMax
                        End If
                    End If
                Else
                    ' Turns the relative step into an absolute factor.
                    lPctOfBMP = lPctOfBMP + lBMPFact
                End If
            End If

            lPctOfBMP = BMPRacAdjustedByArea(lPctOfBMP)

            Return lPctOfBMP
        End If
    End Function

    ''' <summary>
    ''' Area-weighted mean of LandusePct4BMP over unlocked landuses: 60 units at 50% and 40 at 100%
    ''' give (30 + 40)/100 = 0.7. If every landuse is locked, this is 0/0 and gives NaN.
    ''' </summary>
    Private Function BMPPctArea() As Double
        Dim lBmpArea As Double = 0.0
        Dim lTotalArea As Double = 0


        For Each lu As clsBMPLanduse In Me.attReach.attLanduses
            ' Keys are type followed by id, and attLockedLanduseIDs must use the same format.
            Dim landuseId As String = lu.LanduseType & lu.LanduseId
            If attLockedLanduseIDs.Contains(landuseId) = False Then
                Dim lArea As Double = attReach.AreaOfLanduseInReach(landuseId)
                lBmpArea = lBmpArea + (lu.LandusePct4BMP / 100.0) * lArea
                lTotalArea += lArea
            End If
        Next lu

        Return lBmpArea / lTotalArea
    End Function

    Private Function BMPRacAdjustedByArea(ByVal aBmpRac As Double) As Double
        'BMP effetiveness: Lower area will be more effective by bmp than large areas.
        'If the value is 0.5, it means only half of the bmpRac should be applied.
        'By lowering the area representated by the landuse, we pick smaller landuses to break the model.
        Dim lPctarea As Double = BMPPctArea()
        ' Dividing by the area weight scales the factor up, e.g. 0.35 / 0.7 = 0.5; only the upper
        ' bound is capped, and NaN passes through since its comparisons are false.
        aBmpRac = aBmpRac / lPctarea

        If aBmpRac > attBMPRACMax OrElse (Math.Abs(aBmpRac - attBMPRACMax) < 0.0001) Then
            aBmpRac = attBMPRACMax
        End If

        Return aBmpRac
    End Function

    Public Sub Clear()
        If attBMPHistory IsNot Nothing Then
            attBMPHistory.Clear()
            ' Members that read attBMPHistory cannot be used after this until it is reassigned.
            attBMPHistory = Nothing
        End If
    End Sub
End Class
