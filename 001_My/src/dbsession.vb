' Holds public fields named like the columns of the sp_who procedure's result, with no logic of
' its own.
Imports System

Public Class DBSession
    Public spid As Short
    Public ecid As Short
    Public status As String
    Public loginame As String
    Public hostname As String
    Public blk As String
    Public dbname As String
    Public cmd As String
    Public request_id As Integer

End Class
