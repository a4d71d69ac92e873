' Extracts a permit from the server's JSON reply with regular expressions. It then passes the
' permit, with a public key read from disk, to Zenletra7PrincipalMobileCommit.Commit, which makes
' every approval decision. ReadPermit checks only that the identifier and the numbers parse; the
' string fields are validated later by Commit.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>ناقل JSON الخادم؛ لا يقرر الاعتماد بل يمرر تصريحًا خام ليتحقق منه المسار المحلي.</summary>
Public NotInheritable Class Zenletra7PrincipalPermitBridge

    ''' <summary>
    ''' Pinned SHA-256 of the UTF-8 bytes of the trimmed key-file text; Commit refuses any key with
    ''' a different digest.
    ''' </summary>
    Private Const TrustedServerPublicXmlSha256 As String =
        "D3F61C2F8C68C1ACD3ABD1BFFFAD9880995C882F62121E16919820CB0ED014B9"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the first quoted value for the key, matched ignoring case; a value containing a
    ''' quote or backslash does not match and gives an empty string.
    ''' </summary>
    Private Shared Function Field(body As String, name As String) As String
        Dim pattern = """" & Regex.Escape(name) &
            """\s*:\s*""([^""\\]*)"""
        Dim match = Regex.Match(body, pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        Return If(match.Success, match.Groups(1).Value, "")
    End Function

    Private Shared Function NumberField(body As String, name As String) As String
        ' Digits only, followed by a comma, closing brace or the end of the body. Signs, decimals
        ' and quoted numbers give "".
        Dim pattern = """" & Regex.Escape(name) & """\s*:\s*(\d+)(?=\s*(?:[,}]|$))"
        Dim match = Regex.Match(body, pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        Return If(match.Success, match.Groups(1).Value, "")
    End Function

    Public Shared Function ReadPermit(response As String) As Zenletra7PrincipalMobileCommit.Permit
        ' Replies that are blank or longer than 16,384 characters are refused before any pattern
        ' runs.
        If String.IsNullOrWhiteSpace(response) OrElse response.Length > 16384 Then Return Nothing
        ' The authorization object must be flat: its body is matched up to the first closing
        ' brace, with no nested braces inside.
        Dim match = Regex.Match(response,
            """authorization""\s*:\s*\{([^{}]*)\}",
            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        If Not match.Success Then Return Nothing
        Dim body = match.Groups(1).Value
        Dim operationId As Guid
        ' A missing or malformed operationId, userId or expiresUnixSeconds returns Nothing;
        ' NumberStyles.None rejects signs and spaces, and values too large for Integer or Long
        ' fail to parse.
        If Not Guid.TryParse(Field(body, "operationId"), operationId) Then Return Nothing
        Dim userId As Integer
        If Not Integer.TryParse(NumberField(body, "userId"), NumberStyles.None, CultureInfo.InvariantCulture, userId) Then Return Nothing
        Dim expires As Long
        If Not Long.TryParse(NumberField(body, "expiresUnixSeconds"), NumberStyles.None, CultureInfo.InvariantCulture, expires) Then Return Nothing
        ' Missing string fields become empty strings, which Commit's format checks then reject.
        Return New Zenletra7PrincipalMobileCommit.Permit() With {
            .OperationId = operationId, .UserId = userId, .ExpiresUnixSeconds = expires,
            .SchoolCode = Field(body, "schoolCode"), .OldMobile = Field(body, "oldMobile"),
            .NewMobile = Field(body, "newMobile"), .SignatureBase64 = Field(body, "signatureBase64")}
    End Function

    ''' <summary>يقرأ مفتاح الخادم العام من ملف محلي؛ يفشل إغلاقيًا إن لم يتوفر المفتاح.</summary>
    Public Shared Function TryCommit(permit As Zenletra7PrincipalMobileCommit.Permit,
                                     password As String,
                                     ByRef failure As String) As Boolean
        failure = "مفتاح اعتماد خادم DRAVOVO غير مثبت؛ تم منع تغيير الرقم."
        ' Checks the constant's format before anything is read from disk.
        If Not Regex.IsMatch(TrustedServerPublicXmlSha256, "^[0-9A-Fa-f]{64}$") Then Return False
        ' The key file sits in a fixed folder under the machine-wide application data directory;
        ' if it is absent, False is returned with the default message.
        Dim keyPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                   "DRAVOVO", "principal-permit-public.xml")
        If Not File.Exists(keyPath) Then Return False
        ' The file text is trimmed before Commit hashes it, so surrounding whitespace or a
        ' trailing newline does not change the digest.
        Return Zenletra7PrincipalMobileCommit.Commit(
            permit, password, File.ReadAllText(keyPath, Text.Encoding.UTF8).Trim(),
            TrustedServerPublicXmlSha256, failure)
    End Function

End Class
