Imports System
Imports System.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' One row of UserTable as filled by EnumUsers. Strings start as "" rather than Nothing, and each
''' instance gets its own new DBase.
''' </summary>
Public Class DbUser
    ''' <summary>
    ''' Stays 0 from the constructor until a caller sets UserId, so reading it before any assignment
    ''' gives 0.
    ''' </summary>
    Private iUserId As Int64
    Private sEmail As String
    Private sFirstName As String
    Private sLastName As String
    Private oDatabase As DBase
    Public Sub New()
        Me.iUserId = 0
        sEmail = ""
        sFirstName = ""
        sLastName = ""
        oDatabase = New DBase
    End Sub
    Public Property UserId() As Int64
        Get
            Return iUserId
        End Get
        Set(ByVal Value As Int64)
            iUserId = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores any value unchecked, so Email, FirstName and LastName can hold Nothing
    ''' after construction despite starting as "".
    ''' </summary>
    Public Property Email() As String
        Get
            Return sEmail
        End Get
        Set(ByVal Value As String)
            sEmail = Value
        End Set
    End Property
    Public Property FirstName() As String
        Get
            Return sFirstName
        End Get
        Set(ByVal Value As String)
            sFirstName = Value
        End Set
    End Property
    Public Property LastName() As String
        Get
            Return sLastName
        End Get
        Set(ByVal Value As String)
            ' LastName has no link to FirstName or Email; each property is set independently, in
            ' any order.
            sLastName = Value
        End Set
    End Property
    Public Property DB() As DBase
        Get
            Return oDatabase
        End Get

        Set(ByVal Value As DBase)
            ' Assigning here discards the DBase the constructor made, letting a caller supply its
            ' own instead.
            oDatabase = Value
        End Set
    End Property
End Class
