''' <summary>
''' Which fields of a type tagged with TypeIdAttribute ObjectSerializer saves: those carrying
''' MarkerAttribute, or those without it. Normal is the same value as UnmarkedFields, so a type
''' tagged Normal saves all of its fields, since no field carries MarkerAttribute.
''' </summary>
Public Enum Priority
    MarkedFields
    UnmarkedFields
    Normal = UnmarkedFields
End Enum
