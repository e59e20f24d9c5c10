' Lists weight units, with none first as the zero value.
Namespace CalteVanERP.Enum
Public Enum WeightUnitEnum
    none
    g
    kg
    oz
    lb
End Enum
End Namespace
