Imports System.Web
Imports System.Text.RegularExpressions

Module Module1


    ''' <summary>
    ''' Builds a zero-padded string from any value IsDate accepts, so month 3 and minute 7 become 03
    ''' and 07. n_Flag 1 gives date and time with separators, 2 the date only, 3 the time only, 4
    ''' the compact date and 5 the compact date and time. An invalid date or any other flag returns
    ''' an empty string.
    ''' </summary>
    Public Function FormatTime(ByVal s_Time, ByVal n_Flag) As String
        FormatTime = ""
        If Not IsDate(s_Time) Then Exit Function

        Dim s_Y As Object = CStr(Year(CDate(s_Time)))
        Dim s_M As Object = CStr(Month(CDate(s_Time)))
        If Len(s_M) = 1 Then
            s_M = "0" & s_M
        End If
        Dim s_D As Object = CStr(Day(CDate(s_Time)))
        If Len(s_D) = 1 Then
            s_D = "0" & s_D
        End If
        Dim s_H As Object = CStr(Hour(CDate(s_Time)))
        If Len(s_H) = 1 Then
            s_H = "0" & s_H
        End If
        Dim s_I As Object = CStr(Minute(CDate(s_Time)))
        If Len(s_I) = 1 Then
            s_I = "0" & s_I
        End If
        Dim s_S As Object = CStr(Second(CDate(s_Time)))
        If Len(s_S) = 1 Then
            s_S = "0" & s_S
        End If

        Select Case n_Flag
            Case 1
                FormatTime = s_Y & "-" & s_M & "-" & s_D & " " & s_H & ":" & s_I & ":" & s_S
            Case 2
                FormatTime = s_Y & "-" & s_M & "-" & s_D
            Case 3
                FormatTime = s_H & ":" & s_I & ":" & s_S
            Case 4
                FormatTime = s_Y & s_M & s_D
            Case 5
                FormatTime = s_Y & s_M & s_D & s_H & s_I & s_S
        End Select
    End Function


    '字符替换
    Public Function ReplaceTime(ByVal s_Time, ByVal s_Patt) As String
        Dim s_str

        If Not IsDate(s_Time) Then
            ReplaceTime = ""
            Exit Function
        End If

        ' Doubled placeholder letters such as {mm}, {dd} and {ii} are zero-padded, and single
        ' letters are not, so minute 7 fills {ii} with 07 and {i} with 7. {yy} takes the last two
        ' year digits.
        s_str = s_Patt

        Dim s_yyyy As Object = CStr(Year(CDate(s_Time)))
        Dim s_yy As Object = Right(s_yyyy, 2)

        Dim s_m As Object = CStr(Month(CDate(s_Time)))
        Dim s_mm As Object = Right("0" & s_m, 2)

        Dim s_d As Object = CStr(Day(CDate(s_Time)))
        Dim s_dd As Object = Right("0" & s_d, 2)

        Dim s_h As Object = CStr(Hour(CDate(s_Time)))
        Dim s_hh As Object = Right("0" & s_h, 2)

        Dim s_i As Object = CStr(Minute(CDate(s_Time)))
        Dim s_ii As Object = Right("0" & s_i, 2)

        Dim s_s As Object = CStr(Second(CDate(s_Time)))
        Dim s_ss As Object = Right("0" & s_s, 2)

        ' CompareMethod.Text matches case-insensitively, so {MM} is also the month and minutes
        ' need the letter i. The braces keep {m} from matching inside {mm}, so the order of these
        ' calls does not change the result.
        s_str = Replace(s_str, "{yyyy}", s_yyyy, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{yy}", s_yy, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{mm}", s_mm, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{m}", s_m, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{dd}", s_dd, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{d}", s_d, 1, -1, CompareMethod.Text)

        s_str = Replace(s_str, "{hh}", s_hh, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{h}", s_h, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{ii}", s_ii, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{i}", s_i, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{ss}", s_ss, 1, -1, CompareMethod.Text)
        s_str = Replace(s_str, "{s}", s_s, 1, -1, CompareMethod.Text)

        ReplaceTime = s_str
    End Function


    '=======================================================
    '函数名：GetMD5
    '作  用：获取MD5验证值
    '参  数：s --- 源字符串
    '        n_Len --- 截取长度, 32 或 16
    '=======================================================
    Public Function GetMD5(s As String, n_Len As Integer) As String
        Dim s_CharSet = "utf-8"
        Dim Md5 As System.Security.Cryptography.MD5
        Md5 = New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim Bytes As Byte()
        Bytes = Md5.ComputeHash(System.Text.Encoding.GetEncoding(s_CharSet).GetBytes(s))
        Dim Result As New System.Text.StringBuilder(32)
        Dim Index As Integer

        For Index = 0 To Bytes.Length - 1
            Result.Append(Bytes(Index).ToString("x").PadLeft(2, "0"c))
        Next
        ' The 32 lowercase hex characters are two per UTF-8 hash byte. An n_Len of 16 returns
        ' characters 8 to 23, the middle sixteen, and any other value returns all 32.
        If (n_Len = 16) Then
            GetMD5 = Result.ToString.ToLower().Substring(8, 16)
        Else
            GetMD5 = Result.ToString.ToLower()
        End If
    End Function

    Public aStyle, aToolbar

    Public Function GetSAPIvalue(ByVal s_SessionKey As String, ByVal s_ParamName As String) As String
        ' Key A and name Style read the session entry eWebEditor_A_Style, trimmed.
        GetSAPIvalue = Trim(HttpContext.Current.Session("eWebEditor_" & s_SessionKey & "_" & s_ParamName))
    End Function

    ''' <summary>
    ''' Expects hash|value and returns True only when hash equals the 16-character GetMD5 of
    ''' s_EncryptKey followed by value. Only the first pipe splits, so value may contain pipes. An
    ''' empty input or one without a pipe returns False.
    ''' </summary>
    Public Function IsOkSParams(ByVal s_SParams, ByVal s_EncryptKey)
        IsOkSParams = False
        If s_SParams = "" Then Exit Function

        Dim i_Pos As Object = InStr(s_SParams, "|")
        If i_Pos <= 0 Then Exit Function

        Dim s_ParamsKey
        Dim s_ParamsValue
        s_ParamsKey = Left(s_SParams, i_Pos - 1)
        s_ParamsValue = Mid(s_SParams, i_Pos + 1)
        '哈希验证
        If GetMD5(s_EncryptKey & s_ParamsValue, 16) <> s_ParamsKey Then Exit Function

        IsOkSParams = True
    End Function

End Module

''' <summary>
''' Reads config.aspx once per instance and extracts settings written as 'Key = "value" lines.
''' </summary>
Public Class myConfig
    Private Server, Session, Application, Request, Response

    Private sConfig As String

    Public Function getConfigString(ByVal s_Key As String) As String
        ' The key goes into the pattern unescaped and is matched case-insensitively. The greedy .*
        ' stops at a line break, so the value runs to the last quote on its line. When several
        ' lines match, the last one wins.
        Dim s_reg = "'" & s_Key & " = ""(.*)"""
        Dim matchGroup As System.Text.RegularExpressions.Match
        Dim matchs As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(sConfig, s_reg, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        getConfigString = ""
        For Each matchGroup In matchs
            getConfigString = matchGroup.Groups(1).Value.ToString()
        Next
    End Function

    Public Function getConfigArray(ByVal s_Key As String)
        Dim s_reg = "'" & s_Key & " = ""(.*)"""
        Dim matchGroup As System.Text.RegularExpressions.Match
        Dim matchs As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(sConfig, s_reg, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' Values are stored from index 1, leaving element 0 as Nothing. With no match the array is
        ' never allocated and Nothing is returned.
        Dim a_Array() As Object
        Dim a_Count As Object = 0
        For Each matchGroup In matchs
            a_Count += 1
            ReDim Preserve a_Array(a_Count)
            a_Array(a_Count) = matchGroup.Groups(1).Value.ToString()
        Next
        Return a_Array
    End Function

    Private Function ReadFile(s_FileName As Object) As String
        Dim objStreamReader As System.IO.StreamReader
        ' MapPath resolves a relative name against the current request's directory.
        objStreamReader = System.IO.File.OpenText(Server.MapPath(s_FileName))
        ReadFile = objStreamReader.ReadToEnd()
        objStreamReader.Close()
        objStreamReader = Nothing
    End Function

    Sub New()
        ' A current HttpContext is required. The whole file is read here, so both getters only
        ' search sConfig.
        Server = HttpContext.Current.Server
        Session = HttpContext.Current.Session
        Application = HttpContext.Current.Application
        Request = HttpContext.Current.Request
        Response = HttpContext.Current.Response
        sConfig = ReadFile("config.aspx")
    End Sub
End Class
