' Stand-in for the atcData library: timeseries, their attributes, groups, data sources and the
' data manager that the program calls, written from its calls.
Imports atcUtility

Namespace atcData

    ''' <summary>Values(1..n) over Dates.Values(0..n): value i covers the interval ending at date i.</summary>
    Public Class atcTimeseries
        Public Values() As Double = {Double.NaN}
        Public Dates As atcTimeseries
        Public Attributes As atcDataAttributes
        ''' <summary>
        ''' In this stub the flag is a plain field, so setting it does nothing and Values is never
        ''' loaded on demand. In atcData, reading Values while the flag is set first reads the data
        ''' through the timeseries' data source.
        ''' </summary>
        Public ValuesNeedToBeRead As Boolean

        Public Sub New()
            Attributes = New atcDataAttributes(Me)
        End Sub

        Public ReadOnly Property numValues As Integer
            Get
                Return Values.Length - 1
            End Get
        End Property

        Public ReadOnly Property Value(ByVal aIndex As Integer) As Double
            Get
                Return Values(aIndex)
            End Get
        End Property

        Public Function Clone() As atcTimeseries
            Dim lClone As New atcTimeseries
            lClone.Values = CType(Values.Clone, Double())
            If Dates IsNot Nothing Then lClone.Dates = Dates.Clone
            For Each lName As String In Attributes.Names
                lClone.Attributes.Add(lName, Attributes.GetValue(lName))
            Next
            Return lClone
        End Function
    End Class

    ''' <summary>
    ''' Named values of a timeseries. A name not stored is asked of each registered calculator,
    ''' such as the statistics that atcTimeseriesStatistics.Initialize registers.
    ''' </summary>
    Public Class atcDataAttributes
        Public Shared Calculators As New List(Of Func(Of atcTimeseries, String, Object))
        Private pOwner As atcTimeseries
        Private pValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(Optional ByVal aOwner As atcTimeseries = Nothing)
            pOwner = aOwner
        End Sub

        Public Sub Add(ByVal aName As String, ByVal aValue As Object)
            pValues(aName) = aValue
        End Sub

        Public Function GetValue(ByVal aName As String, Optional ByVal aDefault As Object = Nothing) As Object
            If pValues.ContainsKey(aName) Then Return pValues(aName)
            If pOwner IsNot Nothing Then
                For Each lCalculator In Calculators
                    Dim lValue As Object = lCalculator(pOwner, aName)
                    If lValue IsNot Nothing Then Return lValue
                Next
            End If
            Return aDefault
        End Function

        Public ReadOnly Property Names As IEnumerable(Of String)
            Get
                Return pValues.Keys
            End Get
        End Property

        Public Sub Clear()
            pValues.Clear()
        End Sub
    End Class

    Public Class atcTimeseriesGroup
        Inherits atcCollection
    End Class

    Public Class atcDataSource
        Public Specification As String = ""
        Public DataSets As New atcDataGroup

        Public Overridable Sub Clear()
            DataSets.Clear()
        End Sub
    End Class

    Public Class atcDataGroup
        Inherits atcTimeseriesGroup

        ''' <summary>The datasets whose attribute aName has the value aValue, compared as text.</summary>
        Public Function FindData(ByVal aName As String, ByVal aValue As Object) As atcTimeseriesGroup
            Dim lFound As New atcTimeseriesGroup
            For Each lTs As atcTimeseries In Me
                If CStr(lTs.Attributes.GetValue(aName, "")) = CStr(aValue) Then lFound.Add(lTs)
            Next
            Return lFound
        End Function
    End Class

    Public Class atcDataManager
        Public Shared DataSources As New atcCollection

        Public Shared Sub Clear()
            DataSources.Clear()
        End Sub

        Public Shared Function DataSourceBySpecification(ByVal aSpecification As String) As atcDataSource
            For Each lSource As atcDataSource In DataSources
                If String.Equals(lSource.Specification, aSpecification, StringComparison.OrdinalIgnoreCase) Then Return lSource
            Next
            Return Nothing
        End Function
    End Class

    Public Module modTimeseriesMath
        ''' <summary>The part of aTs whose intervals end after aStart and no later than aEnd.</summary>
        Public Function SubsetByDate(ByVal aTs As atcTimeseries, ByVal aStart As Double, ByVal aEnd As Double, ByVal aDataSource As atcDataSource) As atcTimeseries
            Dim lDates As New List(Of Double) From {aStart}
            Dim lValues As New List(Of Double) From {Double.NaN}
            For lIndex As Integer = 1 To aTs.numValues
                Dim lDate As Double = aTs.Dates.Values(lIndex)
                If lDate > aStart AndAlso lDate <= aEnd Then
                    lDates.Add(lDate)
                    lValues.Add(aTs.Values(lIndex))
                End If
            Next
            Dim lSubset As atcTimeseries = aTs.Clone
            lSubset.Values = lValues.ToArray
            lSubset.Dates = New atcTimeseries With {.Values = lDates.ToArray}
            Return lSubset
        End Function

        ''' <summary>The overall span of the group's dates and the span all of them share.</summary>
        Public Function CommonDates(ByVal aGroup As atcTimeseriesGroup, ByRef aFirstStart As Double, ByRef aLastEnd As Double, ByRef aCommonStart As Double, ByRef aCommonEnd As Double) As Boolean
            If aGroup.Count = 0 Then Return False
            aFirstStart = Double.MaxValue : aLastEnd = Double.MinValue
            aCommonStart = Double.MinValue : aCommonEnd = Double.MaxValue
            For Each lTs As atcTimeseries In aGroup
                If lTs.Dates Is Nothing OrElse lTs.numValues < 1 Then Return False
                Dim lStart As Double = lTs.Dates.Values(0)
                Dim lEnd As Double = lTs.Dates.Values(lTs.numValues)
                aFirstStart = Math.Min(aFirstStart, lStart) : aLastEnd = Math.Max(aLastEnd, lEnd)
                aCommonStart = Math.Max(aCommonStart, lStart) : aCommonEnd = Math.Min(aCommonEnd, lEnd)
            Next
            Return aCommonStart < aCommonEnd
        End Function
    End Module
End Namespace
