''' <summary>
''' Zero-based column indices for two four-column layouts; later members count up implicitly.
''' </summary>
Public Enum ColumnLock
    C1Rchres = 0
    C2Pollutant
    C3PerlndId
    C4ImplndId
End Enum

Public Enum ColumnArea
    C1Rchres = 0
    PI 'Perlnd/Implnd
    LuId
    C4BmpPctArea
End Enum
