' Implements IDbEngine over a VistaDB database whose connection string is kept in sConnection.
' SetConnection is meant to run first: it stores the string, takes an existing file path from its
' Data Source entry, and runs a test query against the database. The password, hint and user
' methods each open their own connection from that stored string and read or write the Parameters
' and UserTable tables. Query errors are caught and raised as ErrorEvent, after which the method
' returns False, an empty string or a partial count. Description, site, picture and the used flag
' are only stored and returned.
Option Explicit On

Imports System.IO
Imports VistaDB
Imports VistaDB.Provider

Public Class VistaDbEngine
    Implements IDbEngine
    Private sDescription As String = String.Empty
    Private Shared bCancel As Boolean
    Public Event ErrorEvent(ByVal subject As String, ByVal description As String) Implements IDbEngine.ErrorEvent
    Private sConnection As String = String.Empty
    ''' <summary>
    ''' Holds the path found in the connection string's Data Source entry, and stays empty when that
    ''' path names no existing file.
    ''' </summary>
    Private sFile As String = String.Empty
    Private sPicture As String = String.Empty
    Private sPwdHash As String = String.Empty
    ''' <summary>
    ''' Unlike the other strings this starts as Nothing, so GetSite returns Nothing until SetSite is
    ''' called.
    ''' </summary>
    Private sSite As String
    ''' <summary>
    ''' Held for the caller; no method in this class reads it.
    ''' </summary>
    Private bUsed As Boolean = False

    ' accessor
    Function GetConnection() As String Implements IDbEngine.GetConnection
        Return sConnection
    End Function
    Sub SetDbPicture(ByVal picture As String) Implements IDbEngine.SetDbPicture
        sPicture = picture
    End Sub
    Function GetDbPicture() As String Implements IDbEngine.GetDbPicture
        Return sPicture
    End Function
    Sub SetDescription(ByVal description As String) Implements IDbEngine.SetDescription
        sDescription = description
    End Sub
    Function GetDescription() As String Implements IDbEngine.GetDescription
        Return sDescription
    End Function
    Sub SetSite(ByVal site As String) Implements IDbEngine.SetSite
        sSite = site
    End Sub
    Function GetSite() As String Implements IDbEngine.GetSite
        Return sSite
    End Function

    '/ set connection
    Function SetConnection(ByVal connection As String) As Boolean Implements IDbEngine.SetConnection

        Dim vCon As VistaDBConnection

        ' Cleared first, so a new connection string without an existing Data Source file does not
        ' leave the previous path behind.
        sFile = ""

        ' Stored before the test below, so the string is kept even when SetConnection returns
        ' False.
        sConnection = connection

        Dim sections() As String = connection.Split(";")
        Dim section As String
        Dim arPart() As String
        For Each section In sections
            Dim sLower As String = section.Trim.ToLower
            ' Collapses runs of double spaces so a key written as "Data  Source" still matches;
            ' the original section, not this lowered copy, is split next, so the path keeps its
            ' case.
            sLower = sLower.Replace("  ", " ")
            If sLower.StartsWith("data source") Then
                Dim sPrimary As String
                arPart = section.Split("=")
                sPrimary = ""
                ' Value parts are rejoined with "=" so a path containing one survives the split:
                ' "Data Source = 'a=b.vdb'" splits into "Data Source ", " 'a" and "b.vdb'", which
                ' are trimmed and rejoined as "'a=b.vdb'".
                If arPart.Length >= 2 Then
                    Dim idx As Integer
                    For idx = 1 To arPart.Length - 1
                        sPrimary += IIf(idx = 1, arPart(idx).Trim, "=" + arPart(idx).Trim)
                    Next
                    Dim sUnquoted As String
                    Dim s As String = sPrimary
                    sUnquoted = ""
                    ' Drops a single quote only in the first or last position, so "'a=b.vdb'"
                    ' becomes "a=b.vdb" while inner quotes stay; an empty value skips the loop and
                    ' stays empty.
                    For i As Integer = 0 To sPrimary.Length - 1
                        If i = 0 Then
                            If s.Substring(i, 1) <> "'" Then
                                sUnquoted = sUnquoted + s.Substring(i, 1)
                            End If
                        ElseIf i = sPrimary.Length - 1 Then
                            If s.Substring(i, 1) <> "'" Then
                                sUnquoted = sUnquoted + s.Substring(i, 1)
                            End If
                        Else
                            sUnquoted = sUnquoted + s.Substring(i, 1)
                        End If
                    Next
                    sPrimary = sUnquoted
                    ' Only a value naming an existing file is kept, and the first such entry ends
                    ' the scan; otherwise sFile stays empty.
                    If File.Exists(sPrimary) Then
                        sFile = sPrimary
                        Exit For
                    End If
                End If
            End If
        Next section

        ' Counts rows returned by the test query; -1 marks a failed open or query.
        Dim iVal As Integer = 0

        vCon = New VistaDBConnection
        Try

            vCon.ConnectionString = sConnection
            Try
                vCon.Open()
                ' This one-row query only proves the database can be opened and queried; its value
                ' is never used.
                Using theCommand As VistaDBCommand = New VistaDBCommand("SELECT GETDATE()", vCon)
                    Dim theReader As VistaDBDataReader = theCommand.ExecuteReader()
                    While theReader.Read()
                        iVal += 1
                    End While
                    theReader.Close()
                End Using

            Catch ex As Exception
                RaiseEvent ErrorEvent("VistaEngine.SetConnection", ex.Message)
                iVal = -1
            End Try
        Finally
            ' Disposes the connection on every path, including after an error.
            vCon.Dispose()
        End Try
        ' Returns True only when the test query returned at least one row.
        Return IIf(iVal > 0, True, False)
    End Function
    '/ set password
    Function SetPassword(ByVal hash As String, ByVal hint As String) As Boolean Implements IDbEngine.SetPassword

        ' Writes the hash and the hint as Name/Value rows of the Parameters table over one
        ' connection; each is inserted when its row is missing and updated when present.
        Using vCon As New VistaDBConnection
            vCon.ConnectionString = sConnection
            Try
                vCon.Open()
                Using theCommand As VistaDBCommand = New VistaDBCommand("SELECT COUNT(*) FROM Parameters WHERE [Name] = 'Hash'", vCon)
                    Dim sValue As String = theCommand.ExecuteScalar.ToString
                    Dim iVal As Int64 = Convert.ToInt64(sValue)
                    ' A count of zero means there is no Hash row yet; any nonzero count updates
                    ' every matching row.
                    If iVal = 0 Then
                        Using theUpdate As VistaDBCommand = New VistaDBCommand("INSERT INTO Parameters ([Name], [Value]) VALUES('Hash', @value)", vCon)
                            theUpdate.Parameters.AddWithValue("@value", hash)
                            theUpdate.ExecuteNonQuery()
                        End Using
                    Else
                        Using theUpdate As VistaDBCommand = New VistaDBCommand("UPDATE Parameters SET [Value] = @value WHERE [Name] = 'Hash'", vCon)
                            theUpdate.Parameters.AddWithValue("@value", hash)
                            theUpdate.ExecuteNonQuery()
                        End Using

                    End If
                End Using
                ' The hint is handled the same way after the hash. No transaction wraps the two
                ' steps, so a failure here leaves the hash write in place.
                Using theCommand As VistaDBCommand = New VistaDBCommand("SELECT COUNT(*) FROM Parameters WHERE [Name] = 'Hint'", vCon)
                    Dim sValue As String = theCommand.ExecuteScalar.ToString
                    Dim iVal As Int64 = Convert.ToInt64(sValue)
                    If iVal = 0 Then
                        Using theUpdate As VistaDBCommand = New VistaDBCommand("INSERT INTO Parameters ([Name], [Value]) VALUES('Hint', @value)", vCon)
                            theUpdate.Parameters.AddWithValue("@value", hint)
                            theUpdate.ExecuteNonQuery()
                        End Using
                    Else
                        Using theUpdate As VistaDBCommand = New VistaDBCommand("UPDATE Parameters SET [Value] = @value WHERE [Name] = 'Hint'", vCon)
                            theUpdate.Parameters.AddWithValue("@value", hint)
                            theUpdate.ExecuteNonQuery()
                        End Using

                    End If
                End Using
            Catch ex As Exception
                ' Any error, including a failed open, is reported through ErrorEvent and makes the
                ' method return False.
                RaiseEvent ErrorEvent("VistaEngine.SetPassword", ex.Message)
                Return False
            End Try

        End Using

        Return True
    End Function
    ''' <summary>
    ''' Backs GetPassword and GetPasswordHint by reading the Value of the Parameters row whose Name
    ''' equals what. With several matching rows the last non-null value read wins; a missing row or
    ''' a null value gives an empty string.
    ''' </summary>
    Private Function GetPasswordPhrase(ByVal what As String) As String
        Dim phrase As String = ""
        Using vCon As New VistaDBConnection
            vCon.ConnectionString = sConnection
            Try
                vCon.Open()
                Using theCommand As VistaDBCommand = New VistaDBCommand("SELECT [Value] FROM Parameters WHERE [Name] = @name", vCon)
                    theCommand.Parameters.AddWithValue("@name", what)
                    Dim theReader As VistaDBDataReader = theCommand.ExecuteReader()
                    While theReader.Read()
                        If Not theReader.IsDBNull(0) Then
                            phrase = theReader.GetString(0)
                        End If
                    End While
                    theReader.Close()
                End Using
            Catch ex As Exception
                ' An error also yields an empty string, so callers can tell it from a missing row
                ' only through ErrorEvent.
                RaiseEvent ErrorEvent("VistaEngine.GetPasswordPhrase", ex.Message)
                Return ""
            End Try
        End Using

        Return phrase
    End Function
    Function GetPasswordHint() As String Implements IDbEngine.GetPasswordHint
        Return GetPasswordPhrase("Hint")
    End Function
    Function GetPassword() As String Implements IDbEngine.GetPassword
        ' Returns whatever SetPassword stored under the name Hash.
        Return GetPasswordPhrase("Hash")
    End Function

    ''' <summary>
    ''' Refills the caller's list with one DbUser per UserTable row in UserID order; email and name
    ''' fields are left unset when their columns are null.
    ''' </summary>
    Function EnumUsers(ByRef Users As ArrayList) As Integer Implements IDbEngine.EnumUsers
        Dim myCon As New VistaDBConnection
        Dim User As DbUser
        Dim iItem As Integer = 0
        Dim sSql As String = "SELECT UserID, Email, FirstName, LastName FROM UserTable order by UserID"

        myCon.ConnectionString = sConnection

        ' Cleared before the query, so after an error the list holds only the rows read before the
        ' failure, and the result counts just those.
        Users.Clear()

        Try
            myCon.Open()
            Using theCommand As VistaDBCommand = New VistaDBCommand(sSql, myCon)
                Dim theReader As VistaDBDataReader = theCommand.ExecuteReader()
                While theReader.Read()
                    User = New DbUser
                    ' UserID must be a non-null 64-bit integer column, since it is read without a
                    ' null check.
                    User.UserId = theReader.GetInt64(0)
                    If Not theReader.IsDBNull(1) Then
                        User.Email = theReader.GetString(1)
                    End If
                    If Not theReader.IsDBNull(2) Then
                        User.FirstName = theReader.GetString(2)
                    End If
                    If Not theReader.IsDBNull(3) Then
                        User.LastName = theReader.GetString(3)
                    End If
                    Users.Add(User)
                    iItem += 1
                End While
                theReader.Close()
            End Using
        Catch ex As Exception
            RaiseEvent ErrorEvent("VistaEngine.EnumUsers", ex.Message)
        Finally
            ' Closed in Finally, so the connection is released whether or not the query failed.
            myCon.Close()
        End Try
        ' Returns the list size, which equals iItem because the list was emptied first.
        Return Users.Count
    End Function
    Function GetDbFile() As String Implements IDbEngine.GetDbFile
        ' Empty unless the last SetConnection found an existing file in its Data Source entry.
        Return sFile
    End Function

    Function GetUsed() As Boolean Implements IDbEngine.GetUsed
        Return bUsed
    End Function

    Sub SetUsed(ByVal bUse As Boolean) Implements IDbEngine.SetUsed
        bUsed = bUse
    End Sub

End Class
