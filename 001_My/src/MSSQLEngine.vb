' Implements IDbEngine for SQL Server: each database method opens its own SqlConnection from the
' stored connection string, runs the shared USE command, then its own query, and reports any
' exception through ErrorEvent rather than throwing. The password hash and hint live as Name/Value
' rows in a Parameters table, which TableParametersCheck creates on first use by running
' sCreationParameters as GO-separated batches. SetConnection should come before any other database
' call, since they all read the string it stores. Description, site, picture and the used flag are
' only stored and returned.
Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient

Public Class MSSQLEngine
    Implements IDbEngine

#Region " IDbEngine Declarations "
    ''' <summary>
    ''' Raised with the failing method's label and the exception message; callers learn of failures
    ''' through this event together with the False or empty return values.
    ''' </summary>
    Public Event ErrorEvent(ByVal sSource As String, ByVal sMessage As String) Implements IDbEngine.ErrorEvent

#End Region

#Region " MSSQLEngine Public Declarations "
    ''' <summary>
    ''' Shared and public, so changing it retargets every instance; each method runs it on a fresh
    ''' connection before its real query, so queries go to that database whatever the connection
    ''' string's default is.
    ''' </summary>
    Public Shared sUsingCmd As String = " USE PCSECRETARY "
    ''' <summary>
    ''' Declared with upper bound 20, so it has 21 slots; the constructor fills 0 to 19 and slot 20
    ''' stays Nothing, which TableParametersCheck skips.
    ''' </summary>
    Public Shared sCreationParameters(20) As String
#End Region

#Region " MSSQLEngine Private Declarations "
    Private sDescription As String = String.Empty
    Private sSite As String = String.Empty
    Private sConnection As String = String.Empty
    Private sPicture As String = String.Empty
    Private sPwdHash As String = String.Empty
    Private bUsed As Boolean = False
#End Region

    ''' <summary>
    ''' Every new instance rewrites the same shared array with identical text, so its content does
    ''' not change after the first construction.
    ''' </summary>
    Public Sub New()
        sCreationParameters(0) = "USE [PCSecretary]"
        ' The trailing CRLF is trimmed away in TableParametersCheck, so this element still counts
        ' as a batch separator.
        sCreationParameters(1) = "GO" & vbCrLf
        sCreationParameters(2) = "CREATE TABLE Parameters"
        sCreationParameters(3) = "("
        sCreationParameters(4) = "idParam int IDENTITY(1,1) NOT NULL,"
        sCreationParameters(5) = "[Name] varchar(50) NOT NULL,"
        sCreationParameters(6) = "[Value] varchar(50),"
        sCreationParameters(7) = "CONSTRAINT PK_Parameters PRIMARY KEY CLUSTERED "
        sCreationParameters(8) = "("
        sCreationParameters(9) = vbTab & " idParam ASC"
        sCreationParameters(10) = " )"
        sCreationParameters(11) = ")"
        sCreationParameters(12) = "GO"
        sCreationParameters(13) = "CREATE UNIQUE NONCLUSTERED INDEX IX_Parameters1 ON Parameters"
        sCreationParameters(14) = "("
        sCreationParameters(15) = "[Name] ASC"
        sCreationParameters(16) = ")"
        sCreationParameters(17) = "GO"
        sCreationParameters(18) = "GRANT SELECT, INSERT, UPDATE, DELETE ON [Parameters] TO public"
        sCreationParameters(19) = "GO"
    End Sub

#Region " Public Implementation of IDbEngine "

    Public Shared bCancel As Boolean
    ''' <summary>
    ''' Stores the string before testing it, so later calls use it even when this test fails;
    ''' returns True only if the connection opens and the USE command runs.
    ''' </summary>
    Public Function SetConnection( _
         ByVal connection As String _
     ) As Boolean Implements IDbEngine.SetConnection

        '-------------------------------------------------------------------
        ' First, set up variables.
        ' Next, create the Connection.
        ' Finally, open and use the Connection.
        '-------------------------------------------------------------------
        sConnection = connection
        Using cn As New SqlConnection
            cn.ConnectionString = sConnection
            Try
                cn.Open()
                Using cmd As New SqlClient.SqlCommand _
                    (sUsingCmd, cn)

                    '-------------------------------------------------------------------
                    ' Execute the command.
                    '-------------------------------------------------------------------
                    cmd.ExecuteNonQuery()
                End Using

            Catch e As Exception
                RaiseEvent ErrorEvent("MSSQLEngine.SetConnection", e.Message)
                Return False
            End Try
        End Using

        Return True

    End Function

    Public Function GetConnection() As String Implements IDbEngine.GetConnection
        GetConnection = sConnection
    End Function


    Public Sub SetDbPicture(ByVal picture As String) Implements IDbEngine.SetDbPicture
        sPicture = picture
    End Sub

    Public Function GetDbPicture() As String Implements IDbEngine.GetDbPicture
        GetDbPicture = sPicture
    End Function

    Public Sub SetDescription(ByVal description As String) Implements IDbEngine.SetDescription
        sDescription = description
    End Sub

    Public Function GetDescription() As String Implements IDbEngine.GetDescription
        GetDescription = sDescription
    End Function

    Public Sub SetSite(ByVal site As String) Implements IDbEngine.SetSite
        sSite = site
    End Sub

    Public Function GetSite() As String Implements IDbEngine.GetSite
        GetSite = sSite
    End Function

    ''' <summary>
    ''' Returns True when the Parameters table already exists or was just created, and False after
    ''' reporting an error; callers in this class ignore the result and let their own query fail
    ''' instead.
    ''' </summary>
    Private Function TableParametersCheck() As Boolean
        TableParametersCheck = False

        Using cn As New SqlConnection
            cn.ConnectionString = sConnection

            Try
                cn.Open()
                Using sql As New SqlClient.SqlCommand _
                   (sUsingCmd, cn)
                    sql.ExecuteNonQuery()
                End Using
                ' sysobjects holds one row per object, so the count is 1 if a user table
                ' dbo.Parameters exists and 0 otherwise.
                Using cmdCount As _
                    New SqlClient.SqlCommand("select count(*) from dbo.sysobjects where id = object_id(N'[dbo].[Parameters]') and OBJECTPROPERTY(id, N'IsUserTable') = 1", cn)
                    Dim sResult As String = cmdCount.ExecuteScalar.ToString

                    Dim nbTable As Long = Convert.ToInt64(sResult)
                    If nbTable = 0 Then
                        ' The table doesn't exist, so create it.
                        Dim createSQL As String = ""
                        ' GO is a client-side separator that the server rejects, so lines are
                        ' joined with CRLF until a GO line and then that batch is sent alone: here
                        ' USE [PCSecretary], then CREATE TABLE, then the unique index, then the
                        ' GRANT. Any lines after the last GO would never run.
                        For Each s As String In sCreationParameters
                            If s Is Nothing Then
                                Continue For
                            End If
                            ' Compares ignoring case and surrounding white space, which also
                            ' strips the CRLF appended to element 1.
                            If s.ToLower.Trim <> "go" Then
                                createSQL = createSQL & s & vbCrLf
                            Else
                                Using sql As New SqlClient.SqlCommand _
                                  (createSQL, cn)
                                    sql.ExecuteNonQuery()
                                End Using
                                createSQL = ""
                            End If
                        Next
                    End If

                End Using

                TableParametersCheck = True

            Catch el As Exception
                RaiseEvent ErrorEvent("MSSQLEngine.TableParametersExists", el.Message)
                TableParametersCheck = False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Stored hash, or an empty string when no row exists, the value is NULL or an error occurred.
    ''' </summary>
    Public Function GetPassword() As String Implements IDbEngine.GetPassword
        Return GetPasswordPhrase("Hash")
    End Function

    Public Function GetPasswordHint() As String Implements IDbEngine.GetPasswordHint
        Return GetPasswordPhrase("Hint")
    End Function

    ''' <summary>
    ''' Writes the Hash row and then the Hint row, each by counting and then inserting or updating,
    ''' with the values passed as parameters. The two writes share no transaction, so a failure on
    ''' the hint leaves the new hash in place; returns False after any error.
    ''' </summary>
    Public Function SetPassword(ByVal hash As String, ByVal hint As String) As Boolean _
        Implements IDbEngine.SetPassword

        TableParametersCheck()

        Using cn As New SqlConnection
            cn.ConnectionString = sConnection
            Try
                cn.Open()

                Using sql As New SqlClient.SqlCommand _
                   (sUsingCmd, cn)
                    sql.ExecuteNonQuery()
                End Using
                Using cmdCount As _
                    New SqlClient.SqlCommand("SELECT COUNT(*) FROM Parameters WHERE [Name] = 'Hash'", cn)
                    Dim sResult As String = cmdCount.ExecuteScalar.ToString

                    Dim nbRows As Long = Convert.ToInt64(sResult)

                    ' The unique index on Name allows at most one row per name, so the count is 0
                    ' or 1 and picks insert or update.
                    If nbRows = 0 Then
                        ' the password doesn't exist, create it.
                        Using newCmd As _
                            New SqlClient.SqlCommand("INSERT INTO Parameters ([Name], [Value]) VALUES('Hash', @Value)", cn)
                            newCmd.Parameters.AddWithValue("@Value", hash)
                            newCmd.ExecuteNonQuery()
                        End Using
                    Else
                        ' Update the password
                        Using newCmd As _
                            New SqlClient.SqlCommand("UPDATE Parameters SET [Value] = @Value WHERE [Name] = 'Hash'", cn)
                            newCmd.Parameters.AddWithValue("@Value", hash)
                            newCmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
                Using cmdCount As _
                    New SqlClient.SqlCommand("SELECT COUNT(*) FROM Parameters WHERE [Name] = 'Hint'", cn)
                    Dim sResult As String = cmdCount.ExecuteScalar.ToString

                    Dim nbRows As Long = Convert.ToInt64(sResult)

                    ' Same upsert as for Hash, keyed on the Hint row.
                    If nbRows = 0 Then
                        ' the password hint doesn't exist, create it.
                        Using newCmd As _
                            New SqlClient.SqlCommand("INSERT INTO Parameters ([Name], [Value]) VALUES('Hint', @Value)", cn)
                            newCmd.Parameters.AddWithValue("@Value", hint)
                            newCmd.ExecuteNonQuery()
                        End Using
                    Else
                        ' Update the password hint
                        Using newCmd As _
                            New SqlClient.SqlCommand("UPDATE Parameters SET [Value] = @Value WHERE [Name] = 'Hint'", cn)
                            newCmd.Parameters.AddWithValue("@Value", hint)
                            newCmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            Catch el As Exception
                RaiseEvent ErrorEvent("MSSQLEngine.SetPassword", el.Message)
                Return False
            End Try
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Reads the Value of the Parameters row whose Name equals what; the loop keeps the last
    ''' non-NULL value, and the unique index means there is at most one row.
    ''' </summary>
    Private Function GetPasswordPhrase(ByVal what As String) As String

        GetPasswordPhrase = ""
        ' Creates the table if needed, so the SELECT below finds no row rather than failing on a
        ' missing table.
        TableParametersCheck()

        Using cn As New SqlConnection
            cn.ConnectionString = sConnection

            Try
                cn.Open()
                Using sql As New SqlClient.SqlCommand _
                   (sUsingCmd, cn)
                    sql.ExecuteNonQuery()
                End Using
                Using cmd As _
                    New SqlClient.SqlCommand("SELECT [Value] FROM Parameters WHERE [Name] = @Name", cn)
                    cmd.Parameters.AddWithValue("@Name", what)
                    Dim resultSQL As SqlDataReader = cmd.ExecuteReader()

                    Do While resultSQL.Read
                        If Not resultSQL.IsDBNull(0) Then
                            GetPasswordPhrase = resultSQL.GetString(0)
                        End If
                    Loop

                    resultSQL.Close()
                End Using

            Catch e As Exception
                RaiseEvent ErrorEvent("MSSQLEngine.GetPasswordPhrase", e.Message)
                GetPasswordPhrase = ""
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Replaces the contents of users with one DbUser per row of UserTable in UserID order and
    ''' returns the list's count. NOLOCK reads without waiting on locks, so uncommitted rows can
    ''' appear. On error the rows already added stay in the list and are counted.
    ''' </summary>
    Public Function EnumUsers(ByRef users As System.Collections.ArrayList) As Integer Implements IDbEngine.EnumUsers
        Dim cn As SqlConnection
        Dim nCount As Integer = 0
        cn = New SqlConnection
        Dim command As String
        command = "SELECT UserID, Email, FirstName, LastName FROM UserTable with (nolock) order by UserID"
        cn.ConnectionString = sConnection
        ' Cleared before the Try, so the list never mixes earlier contents with new results.
        users.Clear()

        '-------------------------------------------------------------------
        ' First, set up variables.
        ' Next, create the Connection.
        ' Finally, open and use the Connection.
        '-------------------------------------------------------------------
        Try
            cn.Open()
            Using cmd As New SqlCommand _
                (sUsingCmd, cn)

                '-------------------------------------------------------------------
                ' Execute the command.
                '-------------------------------------------------------------------
                cmd.ExecuteNonQuery()
            End Using
            Using cmdUsers As New SqlCommand _
                (command, cn)
                Dim resultSQL As SqlDataReader = cmdUsers.ExecuteReader()

                Do While resultSQL.Read

                    Dim user As New DbUser
                    ' GetInt64 does no conversion, so UserID must be a bigint column; any other
                    ' type throws and ends the enumeration through the Catch.
                    user.UserId = resultSQL.GetInt64(0)
                    ' Email, FirstName and LastName keep the DbUser defaults when the column is
                    ' NULL.
                    If Not resultSQL.IsDBNull(1) Then
                        user.Email = resultSQL.GetString(1)
                    End If
                    If Not resultSQL.IsDBNull(2) Then
                        user.FirstName = resultSQL.GetString(2)
                    End If
                    If Not resultSQL.IsDBNull(3) Then
                        user.LastName = resultSQL.GetString(3)
                    End If
                    users.Add(user)
                    nCount = nCount + 1
                Loop

                resultSQL.Close()
            End Using
        Catch e As Exception
            RaiseEvent ErrorEvent("MSSQLEngine.EnumUsers", e.Message)
        Finally
            '-------------------------------------------------------------------
            ' Close the connection.
            '-------------------------------------------------------------------
            cn.Close()
        End Try

        ' Equals the rows read here, because the list was cleared first.
        Return users.Count
    End Function

    ''' <summary>
    ''' This engine keeps no database file path, so the result is always empty.
    ''' </summary>
    Public Function GetDbFile() As String Implements IDbEngine.GetDbFile
        Return ""
    End Function

    Public Function GetUsed() As Boolean Implements IDbEngine.GetUsed
        Return bUsed
    End Function

    Public Sub SetUsed(ByVal bUse As Boolean) Implements IDbEngine.SetUsed
        bUsed = bUse
    End Sub
#End Region

End Class
