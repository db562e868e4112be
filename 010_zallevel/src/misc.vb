''' <summary>
''' Holds a two-value sort direction enumeration, with ascending numbered 0 and descending 1.
''' </summary>
Module misc
  Public Enum SortDirection
    ascending = 0
    descending = 1
  End Enum
End Module
