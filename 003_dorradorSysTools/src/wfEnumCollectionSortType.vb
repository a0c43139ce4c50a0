Public Enum wfEnumCollectionSortType As Integer
    StringSort = 0   'Sortiert als String
    IntSort = 1      'Sortiert als Ganzzahl
    NumberSort = 2  'Sortiert als Zahl (Fließkommazahl)
    DateSort = 3      'Sortiert als Datum/Zeit
End Enum
