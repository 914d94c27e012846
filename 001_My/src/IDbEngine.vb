' Describes a wrapper around one database: the connection string, once set, drives the password,
' hint, user and file queries. Description, site, picture and a used flag are simply held.
' Failures surface through ErrorEvent as a subject and a description.
Option Explicit On

Imports VistaDB
Imports VistaDB.Provider

Public Interface IDbEngine

    Event ErrorEvent(ByVal subject As String, ByVal description As String)

    Sub SetDescription(ByVal description As String)
    Function GetDescription() As String
    Sub SetSite(ByVal site As String)
    Function GetSite() As String
    Function SetConnection(ByVal connection As String) As Boolean
    Function GetConnection() As String
    Function SetPassword(ByVal hash As String, ByVal hint As String) As Boolean
    Function GetPassword() As String
    Function GetPasswordHint() As String
    Sub SetDbPicture(ByVal picture As String)
    Function GetDbPicture() As String

    Function EnumUsers(ByRef users As ArrayList) As Integer
    Function GetDbFile() As String
    Sub SetUsed(ByVal bUse As Boolean)
    Function GetUsed() As Boolean
End Interface
