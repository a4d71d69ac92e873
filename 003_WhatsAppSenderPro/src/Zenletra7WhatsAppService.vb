' Declares the constants, the Win32 DPAPI imports and the shared session state used by the other
' parts of the class. The _currentSchool* fields are written by OpenSchoolSession and
' ClearSchoolSession and read through the properties below; the _principal* fields hold the
' development session and mobile flow.
Imports System.Runtime.InteropServices
Imports System.Text

Partial Public NotInheritable Class Zenletra7WhatsAppService

#Region "API Constants"

    Private Const ApiBaseUrl As String = "https://api.dravovo.example"

    Private Const TEST_PRINCIPAL_DEV_SCHOOL_NUMBER As String = "52106"

    Private Const CredentialFolderName As String = "DRAVOVO"
    Private Const CredentialFileName As String = "school-whatsapp-session.dat"
    Private Const RequestTimeoutMs As Integer = 30000
    ''' <summary>
    ''' CRYPTPROTECT_UI_FORBIDDEN: DPAPI has to fail rather than show a prompt.
    ''' </summary>
    Private Const CryptProtectUiForbidden As Integer = &H1

    ''' <summary>
    ''' Matches the Win32 DATA_BLOB layout, length then pointer; sequential layout keeps that order
    ''' when marshaled.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeDataBlob
        Public DataLength As Integer
        Public DataPointer As IntPtr
    End Structure

    <DllImport("Crypt32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CryptProtectData(ByRef inputData As NativeDataBlob,
                                             description As String,
                                             ByRef optionalEntropy As NativeDataBlob,
                                             reserved As IntPtr,
                                             promptStructure As IntPtr,
                                             flags As Integer,
                                             ByRef outputData As NativeDataBlob) As Boolean
    End Function

    <DllImport("Crypt32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CryptUnprotectData(ByRef inputData As NativeDataBlob,
                                               ByRef descriptionPointer As IntPtr,
                                               ByRef optionalEntropy As NativeDataBlob,
                                               reserved As IntPtr,
                                               promptStructure As IntPtr,
                                               flags As Integer,
                                               ByRef outputData As NativeDataBlob) As Boolean
    End Function

    <DllImport("Kernel32.dll", SetLastError:=True)>
    Private Shared Function LocalFree(memoryPointer As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Extra DPAPI input that decryption also needs; changing these bytes makes existing credential
    ''' files unreadable.
    ''' </summary>
    Private Shared ReadOnly CredentialEntropy As Byte() =
        Encoding.UTF8.GetBytes("DRAVOVO-School-WhatsApp-Credentials-v1")

#End Region

#Region "API Current Session"

    Private Shared _currentSchoolToken As String = ""
    Private Shared _currentTokenExpiresAtUtc As Date = Nothing
    Private Shared _currentSchoolCode As String = ""
    Private Shared _currentSchoolName As String = ""

    ' Test-only state of the local principal development session.
    Private Shared _principalDevSession As String = ""
    Private Shared _principalDevSessionExpiry As DateTime = Nothing
    Private Shared _principalDevSchoolToken As String = ""
    Private Shared _principalMobileFlowId As String = ""
    Private Shared _principalMobileFlowAuthorization As String = ""
    Private Shared _principalMobileFlowExpiresUtc As Date = Nothing

    ''' <summary>
    ''' With a private constructor and NotInheritable, no instances exist and every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Needs a non-blank token that stays valid for more than one more minute. Example: a token
    ''' expiring 30 seconds from now reads as False, so callers reopen the saved session before
    ''' sending.
    ''' </summary>
    Public Shared ReadOnly Property HasValidSchoolSession As Boolean
        Get
            If _currentSchoolToken.Trim() = "" Then
                Return False
            End If

            Return _currentTokenExpiresAtUtc > Date.UtcNow.AddMinutes(1)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentSchoolCode As String
        Get
            Return _currentSchoolCode
        End Get
    End Property

    Public Shared ReadOnly Property CurrentSchoolName As String
        Get
            Return _currentSchoolName
        End Get
    End Property

    ''' <summary>
    ''' Only tests that the file exists, not whether it can be decrypted.
    ''' </summary>
    Public Shared ReadOnly Property HasSavedSchoolCredentials As Boolean
        Get
            Try
                Return IO.File.Exists(GetCredentialFilePath())
            Catch
                Return False
            End Try
        End Get
    End Property

#End Region


End Class
