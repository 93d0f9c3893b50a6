' Declares a Short-backed enumeration of six kinds; None, zero, is its default.
Namespace NorsaVik
Public Enum Hard_Type As Short
    None = 0
    Hasp4 = 1
    Superpro = 2
    Server = 3
    Pasori = 4
    Cloud = 5
End Enum
End Namespace
