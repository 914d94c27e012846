' Groups an engine name, prefix, connection string and web site as public string fields, each
' starting empty.
Option Explicit On

Public Class SQLProperty
    Public sEngine As String
    Public sPrefix As String
    Public sConnection As String
    Public sWebSite As String

    Public Sub New()
        sEngine = ""
        sPrefix = ""
        sConnection = ""
        sWebSite = ""
    End Sub
End Class
