''' <summary>
''' Holds one map's YM before and after a change, as built by YMAssignments.GetYMChanges.
''' </summary>
Public Structure YMChange
    Public mapid As MapID
    Public oldYM As String
    Public newYM As String
End Structure
