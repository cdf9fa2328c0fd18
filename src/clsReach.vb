Imports atcData
Imports atcUCI
Imports atcUtility

''' <summary>
''' One RCHRES of the model (or of the spec): its in-stream loads, point sources and land uses, the
''' concentrations recorded after each trial, and the BMP edits of one trial.
''' </summary>
Public Class clsReach
    ''' <summary>The trial number loads are recorded under; BuildExtTargetDictionary resets it.</summary>
    Public Shared attTrialNumber As Integer = 0

    Public attId As Integer
    Public attLoads As New atcCollection 'of clsLoadScenario (constituent)
    Public attLoadsPS As New atcCollection 'of clsLoadScenario (point source)
    Public attLanduses As New atcCollection 'of clsBMPLanduse ("P101")
    Public attOutputFilename As String = ""
    Public attApplyFlowReduction As Boolean = False
    Private pProject As clsProject

    Public Sub New(ByVal aProject As clsProject, ByVal aId As Integer)
        pProject = aProject
        attId = aId
    End Sub

    Public ReadOnly Property RchresOperation As HspfOperation
        Get
            Return pProject.OpnBlks("RCHRES").OperFromId(attId)
        End Get
    End Property

    Public Function IsTargeted(Optional ByVal aConstituent As String = "") As Boolean
        For Each lLoad As clsLoadScenario In attLoads
            If lLoad.IsTargeted AndAlso (aConstituent = "" OrElse lLoad.attConstituent = aConstituent) Then Return True
        Next
        Return False
    End Function

    Public Function IsInViolation() As Boolean
        Return Me(-1, True, "")
    End Function

    ''' <summary>
    ''' The violation test at a trial number: True when a load of aConstituent (any, when empty),
    ''' targeted ones only when aTargetedOnly, violates its threshold.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal aTrialNumber As Integer, ByVal aTargetedOnly As Boolean, ByVal aConstituent As String) As Boolean
        Get
            For Each lLoad As clsLoadScenario In attLoads
                If (lLoad.IsTargeted OrElse Not aTargetedOnly) AndAlso (aConstituent = "" OrElse lLoad.attConstituent = aConstituent) AndAlso lLoad(aTrialNumber) Then Return True
            Next
            Return False
        End Get
    End Property

    Public Function IsBMPOverApplied(ByVal aTrialNumber As Integer, ByVal aConstituent As String) As Boolean
        For Each lLoad As clsLoadScenario In attLoads
            If lLoad.IsTargeted AndAlso lLoad.attBMPHistory.Count > 0 AndAlso (aConstituent = "" OrElse lLoad.attConstituent = aConstituent) AndAlso lLoad.IsBMPOverApplied(aTrialNumber) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when a targeted load violates its threshold and its BMP is below its maximum.</summary>
    Public Function IsMoreNPSBMPPossible() As Boolean
        For Each lLoad As clsLoadScenario In attLoads
            If lLoad.IsTargeted AndAlso lLoad(-1) AndAlso Not lLoad.IsBMPatMax(-1) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when a point source is flagged for reduction and not yet switched off.</summary>
    Public Function IsMorePSBMPPossible() As Boolean
        For Each lPS As clsLoadScenario In attLoadsPS
            If lPS.attApplyPointSourceReduction AndAlso lPS.attBMPRacActive > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Area of a land segment ("P101" or "I101") draining to the reach, directly and through the
    ''' reach's BMPRAC, from the mass-link area factors.
    ''' </summary>
    Public Function AreaOfLanduseInReach(ByVal aLanduseKey As String) As Double
        Dim lArea As Double = 0.0
        For Each lConnection As HspfConnection In pProject.Connections
            If IsLandConnection(lConnection, aLanduseKey) AndAlso lConnection.Target.VolId = attId Then lArea += lConnection.MFact
        Next
        Return lArea
    End Function

    Private Shared Function IsLandConnection(ByVal aConnection As HspfConnection, ByVal aLanduseKey As String) As Boolean
        With aConnection
            Return .Typ = 3 AndAlso .Source.VolName = If(aLanduseKey.StartsWith("P"), "PERLND", "IMPLND") AndAlso .Source.VolId = CInt(aLanduseKey.Substring(1)) _
                AndAlso (.Target.VolName = "RCHRES" OrElse .Target.VolName = "BMPRAC")
        End With
    End Function

    ''' <summary>
    ''' Records, under the project's current trial number, each load's flow-weighted
    ''' concentration from the reach's output datasets (-99.9 where a dataset is missing) and each
    ''' point source's mean load at its current factor.
    ''' </summary>
    Public Sub RecordLoads()
        attTrialNumber = pProject.TrialCount
        Dim lFlowTs As atcTimeseries = Nothing
        Dim lFlow As clsLoadScenario = attLoads.ItemByKey("FLOW")
        If lFlow IsNot Nothing Then lFlowTs = pProject.GetTser(attOutputFilename, lFlow.attDatasetId)
        For Each lLoad As clsLoadScenario In attLoads
            Dim lConc As Double = -99.9
            Dim lTs As atcTimeseries = pProject.GetTser(attOutputFilename, lLoad.attDatasetId)
            If lTs IsNot Nothing AndAlso lFlowTs IsNot Nothing Then
                Dim lSpec As New atcDataAttributes
                lSpec.Add("Log", lLoad.attLogTransform)
                If lLoad.attLogTransform AndAlso pProject.attSpec.Rounding Then lSpec.Add("SigDigit", 1)
                If lLoad.attFlowRange IsNot Nothing Then lSpec.Add("FlowRange", lLoad.attFlowRange)
                lConc = clsUtil.FlowWeightedConc(lTs, lFlowTs, lSpec)
            End If
            lLoad.RecordBMPEffect(attTrialNumber, lLoad.attBMPRacActive, lConc)
        Next
        For Each lPS As clsLoadScenario In attLoadsPS
            Dim lTs As atcTimeseries = pProject.GetTser(pProject.GetDataSourceFullFilename(lPS.attPointSourceDataSource), lPS.attPointSourceDataId)
            lPS.RecordBMPEffect(attTrialNumber, lPS.attBMPRacActive, If(lTs Is Nothing, -99.9, lTs.Attributes.GetValue("Mean", -99.9) * lPS.attBMPRacActive))
        Next
    End Sub

    ''' <summary>
    ''' Adds the reach's BMPRAC, with the reach's id, ahead of the reach in OPN SEQUENCE and draining
    ''' into it, and a connection into it from each land segment of the reach, at area 0 until
    ''' SetAllBmpAreaPercent moves area over.
    ''' </summary>
    Public Sub AddBmp()
        If pProject.OpnBlks("BMPRAC").OperFromId(attId) IsNot Nothing Then Exit Sub
        Dim lBmp As New HspfOperation With {.Name = "BMPRAC", .Id = attId}
        pProject.OpnBlks("BMPRAC").Ids.Add(lBmp)
        pProject.OpnSeqBlock.Opns.Insert(pProject.OpnSeqBlock.Opns.IndexOf(RchresOperation), lBmp)
        Dim lMassLink As Integer = 0
        For Each lConnection As HspfConnection In pProject.Connections.Cast(Of HspfConnection).ToList
            If lConnection.Typ = 3 AndAlso lConnection.Target.Opn Is RchresOperation AndAlso lConnection.Source.VolName.EndsWith("LND") Then
                AddConnection(lConnection.Source.Opn, lBmp, 0.0, lConnection.MassLink)
                lMassLink = lConnection.MassLink
            End If
        Next
        AddConnection(lBmp, RchresOperation, 1.0, lMassLink)
    End Sub

    Private Sub AddConnection(ByVal aSource As HspfOperation, ByVal aTarget As HspfOperation, ByVal aMFact As Double, ByVal aMassLink As Integer)
        Dim lConnection As New HspfConnection With {.Typ = 3, .MFact = aMFact, .MassLink = aMassLink}
        With lConnection.Source
            .VolName = aSource.Name
            .VolId = aSource.Id
            .Opn = aSource
        End With
        With lConnection.Target
            .VolName = aTarget.Name
            .VolId = aTarget.Id
            .Opn = aTarget
        End With
        pProject.Connections.Add(lConnection)
        aSource.Targets.Add(lConnection)
        aTarget.Sources.Add(lConnection)
        pProject.MassLinkUsageLookupNew.ItemByKey(clsProject.BuildConnKey(lConnection)) = aMassLink
    End Sub

    ''' <summary>
    ''' Splits each land use's area between the reach and its BMPRAC by the land use's BMP percent.
    ''' </summary>
    Public Sub SetAllBmpAreaPercent(ByVal aUci As HspfUci, ByVal aBmpId As Integer, ByVal aRchId As Integer)
        For Each lLanduse As clsBMPLanduse In attLanduses
            Dim lDirect As HspfConnection = Nothing
            Dim lThroughBmp As HspfConnection = Nothing
            For Each lConnection As HspfConnection In aUci.Connections
                If Not IsLandConnection(lConnection, lLanduse.LanduseType & lLanduse.LanduseId) Then Continue For
                If lConnection.Target.VolName = "RCHRES" AndAlso lConnection.Target.VolId = aRchId Then lDirect = lConnection
                If lConnection.Target.VolName = "BMPRAC" AndAlso lConnection.Target.VolId = aBmpId Then lThroughBmp = lConnection
            Next
            If lDirect Is Nothing OrElse lThroughBmp Is Nothing Then Continue For
            Dim lArea As Double = lDirect.MFact + lThroughBmp.MFact
            lThroughBmp.MFact = lArea * lLanduse.LandusePct4BMP / 100.0
            lDirect.MFact = lArea - lThroughBmp.MFact
        Next
    End Sub

    ''' <summary>
    ''' Sets each targeted load's removal fraction in the reach's BMPRAC from its estimate where it
    ''' violates its target or is over-applied, keeping the current factor where the target is met, and scales each point source
    ''' flagged for reduction through its MFACT from attPointSourceMFact0 (factor 0 = off).
    ''' </summary>
    Public Sub SetBmpRemoval()
        Dim lBmp As HspfOperation = pProject.OpnBlks("BMPRAC").OperFromId(attId)
        For Each lLoad As clsLoadScenario In attLoads
            If Not lLoad.IsTargeted OrElse lLoad.attBMPHistory.Count = 0 Then Continue For
            Dim lFactor As Double = CType(lLoad.attBMPHistory.ItemByIndex(lLoad.attBMPHistory.Count - 1), BmpEffect).attBMPFactor
            If lLoad(-1) OrElse lLoad.IsBMPOverApplied(-1) Then
                Dim lEstimate As Double = If(lLoad.attSaveLastChangeOnly, lLoad.BMPRAC(), lLoad.BMPRACReg())
                If Not Double.IsNaN(lEstimate) Then lFactor = lEstimate
            End If
            If lFactor > 0 AndAlso lLoad.attBMPStart Is Nothing Then lLoad.attBMPStart = New BmpEffect(lFactor, lLoad.LoadConc)
            lLoad.attBMPRacActive = lFactor
            If lBmp IsNot Nothing Then lBmp.Removal.ItemByKey(lLoad.attConstituent) = lFactor
        Next
        For Each lPS As clsLoadScenario In attLoadsPS
            If Not lPS.attApplyPointSourceReduction Then Continue For
            lPS.attBMPRacActive = Math.Max(0.0, lPS.attBMPRacActive - 0.5)
            For Each lSource As HspfPointSource In pProject.PointSources
                If lSource.AssocOperationId = attId AndAlso lSource.Source.VolName = lPS.attPointSourceDataSource AndAlso lSource.Source.VolId = lPS.attPointSourceDataId Then
                    If lPS.attPointSourceMFact0 < -90 Then lPS.attPointSourceMFact0 = lSource.MFact
                    lSource.MFact = lPS.attPointSourceMFact0 * lPS.attBMPRacActive
                End If
            Next
        Next
    End Sub
End Class
