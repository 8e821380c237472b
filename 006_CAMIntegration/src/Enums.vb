''' <summary>
''' Defines two polarity sets: LayerPolarity adds None (2) beside Positive 0 and Negative 1, which
''' Polarity shares.
''' </summary>
Public Enum LayerPolarity
    None = 2
    Positive = 0
    Negative = 1
End Enum
Public Enum Polarity
    Positive = 0
    Negative = 1
End Enum
