''' <summary>
''' Six Short-backed codes; None is 0, so an uninitialized Hard_Type holds None.
''' </summary>
Public Enum Hard_Type As Short
    None = 0
    Hasp4 = 1
    Superpro = 2
    Server = 3
    Pasori = 4
    Cloud = 5
End Enum
