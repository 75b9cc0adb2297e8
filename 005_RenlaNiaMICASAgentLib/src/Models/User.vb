Imports System.Text
Imports System.Security.Cryptography

Namespace Models

  Public Class User

#Region "Private Declarations"

    Private mstrAuthorizationRoleName As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Create a new user instance.
    ''' </summary>
    Public Sub New()
      ID = -1
    End Sub

    ''' <summary>
    ''' Create a new user instance from a database record.
    ''' </summary>
    ''' <param name="objReader">The IDataReader which represents the current database record.</param>
    Public Sub New(objReader As IDataReader)
      ID = -1
      ID = Data.DataHelper.GetInteger(objReader, "ID", 0)
      Username = Data.DataHelper.GetString(objReader, "Username")
      Me.LimitGroup = Data.DataHelper.GetString(objReader, "LimitGroup")
      Me.AuthorityGroup = Data.DataHelper.GetString(objReader, "AuthorityGroup")
      LastLoginDate = Data.DataHelper.GetDateTime(objReader, "LastLoginDate")
      AuthorizationRoleID = Data.DataHelper.GetInteger(objReader, "AuthorizationRoleID", 0)
      PasswordHash = Data.DataHelper.GetString(objReader, "PasswordHash")
      mstrAuthorizationRoleName = Data.DataHelper.GetString(objReader, "AuthorizationRoleName")
      UserType = CType([Enum].Parse(GetType(UserTypes), Data.DataHelper.GetInteger(objReader, "UserTypeIndex", 0).ToString), UserTypes)
      Select Case UserType
        Case UserTypes.Standard
          ForcePasswordChange = Data.DataHelper.GetBoolean(objReader, "ForcePasswordChange")
        Case Else
          ForcePasswordChange = False
      End Select

      AddedByUser = Data.DataHelper.GetString(objReader, "AddedByUser")
      DateAdded = Data.DataHelper.GetDateTime(objReader, "DateAdded")
      ChangedByUser = Data.DataHelper.GetString(objReader, "ChangedByUser")
      DateLastChanged = Data.DataHelper.GetDateTime(objReader, "DateLastChanged")
    End Sub

#End Region

#Region "Enumerations"

    Public Enum UserTypes
      Standard
      WindowsIntegrated
    End Enum

#End Region

#Region "Properties"

    Public Property ID As Integer
    Public Property Username As String
    Public Property AuthorityGroup As String
    Public Property LimitGroup As String
    Public Property LastLoginDate As DateTime
    Public Property AuthorizationRoleID As Integer
    Public Property PasswordHash As String
    Public Property UserType As UserTypes
    Public Property ForcePasswordChange As Boolean
    Public Property AddedByUser As String
    Public Property DateAdded As DateTime
    Public Property ChangedByUser As String
    Public Property DateLastChanged As DateTime

    Public ReadOnly Property AuthorizationRoleName() As String
      Get
        Return mstrAuthorizationRoleName
      End Get
    End Property

#End Region

#Region "Methods"

    Public Sub SetPassword(Value As String)
      PasswordHash = HashString(Value)
      ForcePasswordChange = False
    End Sub

    ''' <summary>
    ''' Return an MD5 hash of the specified string.
    ''' </summary>
    ''' <param name="strValue">The string value to hash.</param>
    ''' <returns>The hash of the specified string value.</returns>
    Public Shared Function HashString(strValue As String) As String
      Dim md5obj As New MD5CryptoServiceProvider
      Dim bytesToHash() As Byte
      Dim enc As System.Text.Encoding
      Dim b As Byte
      Dim strBuffer As String = ""

      enc = Encoding.UTF8

      If strValue = String.Empty Then
        Return String.Empty
      Else

        ' Convert the input string to a byte array and compute the hash.

        bytesToHash = Encoding.UTF8.GetBytes(strValue)

        Dim hash() As Byte = md5obj.ComputeHash(bytesToHash)

        ' Loop through each byte of the hashed data
        '  and format each one as a hexadecimal string.
        For Each b In hash
          strBuffer = strBuffer & Right("00" & Hex(b), 2)
        Next

        ' Return the hexadecimal string.
        Return strBuffer
      End If

    End Function

#End Region
  End Class

End Namespace
