''' <summary>
''' Outcome of a feed or report call, kept as text in getCallStatus.
''' </summary>
Public Enum Status
    Failed
End Enum
