' Weight units gram, kilogram, ounce and pound, numbered 1 to 4 after none.
Namespace CalteVanERP.Enum
Public Enum WeightUnitEnum
    none = 0
    g = 1
    kg = 2
    oz = 3
    lb = 4
End Enum
End Namespace
