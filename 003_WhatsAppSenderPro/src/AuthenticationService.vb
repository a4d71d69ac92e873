' Defines two plain data holders for sign-in: one carries a user's identity, role and permission
' flags, the other carries the outcome of a sign-in attempt with its message, user, remaining
' attempts and lockout time.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Public Class SecurityUser

    Public Property UserID As Integer
    Public Property FullName As String
    Public Property UserName As String
    Public Property JobTitle As String
    Public Property RoleID As Integer
    Public Property RoleCode As String
    Public Property RoleName As String
    Public Property DefaultScreenKey As String
    Public Property MustChangePassword As Boolean
    Public Property LastLoginAt As Date?
    ''' <summary>
    ''' Each instance starts with its own empty dictionary, and its keys match ignoring case, so
    ''' "Send" and "SEND" are the same permission.
    ''' </summary>
    Public Property Permissions As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

End Class

Public Class AuthenticationResult

    Public Property Success As Boolean
    Public Property Message As String
    Public Property User As SecurityUser
    Public Property RemainingAttempts As Integer
    Public Property LockedUntil As Date?

End Class
