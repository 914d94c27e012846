''' <summary>
''' One engine row of the Options dialog: its name, whether it was in use when the dialog opened
''' (bOldState) and whether it is ticked now (bNewState).
''' </summary>
Public Class SQLState
    Public sSQLEngine As String = ""
    Public bOldState As Boolean = False
    Public bNewState As Boolean = False
End Class
