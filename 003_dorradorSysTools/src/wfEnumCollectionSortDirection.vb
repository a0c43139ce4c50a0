Public Enum wfEnumCollectionSortDirection As Integer
    Ascending = 1 'Aufsteigende Sortierung
    Descending = 2  'Absteigende Sortierung
End Enum
