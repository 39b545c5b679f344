' Numbers four kinds of field value, starting at one.
Option Infer Off
Option Strict On
Public Enum FieldType
    [Integer] = 1
    [Real] = 2
    [String] = 3
    [Timestamp] = 4
End Enum
