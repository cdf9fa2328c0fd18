Public Enum ColumnPointSrc
    C1PtSrc = 0 'index of point source
    ''' <summary>
    ''' Later members follow C1PtSrc implicitly, taking values 1 through 3.
    ''' </summary>
    C2PtSrcId
    C3TargetRchresId
    C4Pollutant
End Enum
