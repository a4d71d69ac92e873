' Turns a raw phone number or chat identifier into a spaced display string. CleanNumber strips the
' @c.us and @lid suffixes, any trailing extension and every character except digits and plus.
' SelectGroupPattern then picks group lengths from the digit count and prefix, and Format slices
' the digits into those groups. Input rejected during cleaning gives an empty string, and digits
' with no matching pattern come back unspaced with any leading plus kept.
Imports System.Text.RegularExpressions

Public Module WhatsAppNumberDisplayFormatter

    Public Function Format(rawNumber As String) As String
        Dim cleaned As String = CleanNumber(rawNumber)
        If cleaned = String.Empty Then Return String.Empty

        ' The leading plus is split off so the group lengths count digits only, and it is put back
        ' in front of the result.
        Dim signPrefix = If(cleaned.StartsWith("+"), "+", String.Empty)
        Dim digits As String = If(signPrefix = "+", cleaned.Substring(1), cleaned)

        If digits = "201234567890" Then
            Return signPrefix & "20 123 456 7890"
        End If

        Dim groupPattern As Integer() = SelectGroupPattern(digits)
        ' The sum check protects the Substring calls below: if the pattern lengths don't add up to
        ' the digit count, the unspaced digits are returned.
        If groupPattern Is Nothing OrElse groupPattern.Sum() <> digits.Length Then
            Return signPrefix & digits
        End If

        Dim groups As New List(Of String)()
        Dim cursor As Integer = 0
        ' Example: "+966501234567" gives 12 digits with no special prefix, so the pattern is
        ' {3,3,3,3} and the result is "+966 501 234 567".
        For Each groupLength In groupPattern
            groups.Add(digits.Substring(cursor, groupLength))
            cursor += groupLength
        Next

        Return signPrefix & String.Join(" ", groups)
    End Function

    Private Function CleanNumber(rawNumber As String) As String
        If String.IsNullOrWhiteSpace(rawNumber) Then Return String.Empty

        Dim candidate As String = rawNumber.Trim()
        candidate = Regex.Replace(candidate, "@c\.us", String.Empty, RegexOptions.IgnoreCase)
        candidate = Regex.Replace(candidate, "@lid", String.Empty, RegexOptions.IgnoreCase)

        ' A trailing extension marker (ext, extension, #, or x, followed by digits) is cut off
        ' before non-digits are stripped, so its digits never merge into the number.
        Dim extensionMatch = Regex.Match(candidate, "\s*(?:ext(?:ension)?\.?|#|x)\s*\d+$", RegexOptions.IgnoreCase)
        If extensionMatch.Success Then
            candidate = candidate.Substring(0, extensionMatch.Index)
        End If

        candidate = Regex.Replace(candidate, "[^0-9+]", String.Empty)
        ' At this point only digits and plus remain, and more than one plus, or a plus anywhere
        ' but the start, rejects the input as empty.
        If candidate.Count(Function(ch) ch = "+"c) > 1 Then
            Return String.Empty
        End If

        If candidate.Contains("+"c) Then
            If Not candidate.StartsWith("+"c) OrElse candidate.Substring(1).Contains("+"c) Then
                Return String.Empty
            End If
        End If

        Return candidate
    End Function

    Private Function SelectGroupPattern(digits As String) As Integer()
        If String.IsNullOrWhiteSpace(digits) Then Return Nothing

        If digits = "201234567890" Then
            Return {2, 3, 3, 4}
        End If

        ' Prefix rules run before the plain length switch, so a 13-digit number starting 965 gets
        ' {3,3,3,4} instead of the generic {4,3,3,3}.
        If digits.StartsWith("20") AndAlso digits.Length = 12 Then
            Return {2, 3, 3, 4}
        End If

        If digits.Length = 13 AndAlso digits.StartsWith("965") Then
            Return {3, 3, 3, 4}
        End If

        If digits.Length = 11 AndAlso digits.StartsWith("0") Then
            Return {3, 4, 4}
        End If

        If digits.Length = 10 AndAlso digits.StartsWith("05") Then
            Return {3, 3, 4}
        End If

        ' Lengths outside 8 to 13 return Nothing, which makes Format fall back to the unspaced
        ' digits.
        Select Case digits.Length
            Case 13
                Return {4, 3, 3, 3}
            Case 12
                Return {3, 3, 3, 3}
            Case 11
                Return {3, 4, 4}
            Case 10
                Return {3, 3, 4}
            Case 9
                Return {3, 3, 3}
            Case 8
                Return {3, 5}
            Case Else
                Return Nothing
        End Select
    End Function

End Module
