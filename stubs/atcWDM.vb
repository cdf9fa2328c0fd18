' Stand-in for the atcWDM library. It does not read the binary WDM format: a ".wdm" file here is
' the plain text format described in stubs/README.md, one dataset a line.
Imports atcData

Namespace atcWDM

    Public Class atcDataSourceWDM
        Inherits atcDataSource

        Public Shared HSPFMsgFilename As String = ""

        ''' <summary>Reads every dataset line: id, constituent, start date, then one value a day.</summary>
        Public Function Open(ByVal aFilename As String) As Boolean
            If Not File.Exists(aFilename) Then Return False
            Specification = aFilename
            DataSets.Clear()
            Try
                For Each lLine As String In File.ReadAllLines(aFilename)
                    If lLine.Trim = "" OrElse lLine.Contains("***") Then Continue For
                    Dim lFields() As String = lLine.Split(vbTab)
                    Dim lTs As New atcTimeseries
                    lTs.Attributes.Add("ID", CInt(lFields(0)))
                    lTs.Attributes.Add("Constituent", lFields(1))
                    Dim lStart As Double = Date.ParseExact(lFields(2), "yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture).ToOADate
                    ReDim lTs.Values(lFields.Length - 3)
                    lTs.Dates = New atcTimeseries
                    ReDim lTs.Dates.Values(lFields.Length - 3)
                    lTs.Values(0) = Double.NaN
                    lTs.Dates.Values(0) = lStart
                    For lIndex As Integer = 1 To lTs.numValues
                        lTs.Values(lIndex) = Double.Parse(lFields(lIndex + 2), Globalization.CultureInfo.InvariantCulture)
                        lTs.Dates.Values(lIndex) = lStart + lIndex
                    Next
                    DataSets.Add(lTs)
                Next
                Return True
            Catch
                DataSets.Clear()
                Return False
            End Try
        End Function
    End Class
End Namespace
