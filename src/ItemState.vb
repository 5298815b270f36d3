''' <summary>
''' Two item states: Open or Closed.
''' </summary>
Public Enum ItemState
    Open
    Closed
End Enum
