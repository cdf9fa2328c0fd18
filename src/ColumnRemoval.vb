''' <summary>
''' Zero-based column indices 0 through 9, with each value set explicitly to its position.
''' </summary>
Public Enum ColumnRemoval
    C1Rchres = 0
    C2Pollutant = 1
    C3ThresholdConc = 2
    C4Tolerance = 3
    C5BmpMaxRac = 4
    C6LogTransform = 5
    C7FlowRangeLow = 6
    C8FlowRangeHigh = 7
    C9FlowRangeType = 8
    C10FlowMinDatasetSize = 9
End Enum
