' Checks and normalizes text entered as IPv4 addresses, subnet masks, host names and tool strings.
' The regex checks act as gates for the others: FixIP and ValidIPString do nothing further unless
' ValidIPSyntax passes, ValidIPString and ValidSubnetMask test each part with IsDigitString, and
' IsSameSubnet uses IsDefinedAddress and FixIP before parsing with IPAddress. Most functions catch
' their own exceptions, write them to Trace, and fall back to the input unchanged or to False. No
' state is shared between calls; the only module constant caps host name length.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Net
Imports System.Text.RegularExpressions

Module Validation

    ''''''''''''''''
    ' Constants

    ' Host Name
    Const MAX_HOST_NAME_LEN As Integer = 24

    ''''''''''''''''''''
    ' Public Subroutines

    Public Function FixIP(ByVal IPAddr As String) As String

        Try
            Dim Index As Integer
            Dim ourAddr As String
            Dim ArrIPParts() As String
            Dim ourPart As Integer

            If ValidIPSyntax(IPAddr) = False Then
                FixIP = IPAddr
                Exit Function
            End If

            ourAddr = ""
            ' ValidIPSyntax has already required exactly three dots, so Split yields four parts
            ' and indexes 0 to 3 exist.
            ArrIPParts = Split(IPAddr, ".")
            For Index = 0 To 3
                ourPart = CInt(ArrIPParts(Index))
                ourAddr &= CStr(ourPart)
                If Index < 3 Then
                    ourAddr &= "."
                End If
            Next Index
            FixIP = ourAddr
            Exit Function

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        FixIP = IPAddr

    End Function

    ''' <summary>
    ''' Removes every comma and double quote, then collapses runs of spaces and trims. Example: ' a,
    ''' "b" ' becomes ' a  b ', and RemoveSpace turns that into "a b".
    ''' </summary>
    Public Function FixStringForTool(ByVal ourString As String) As String

        Try
            FixStringForTool = Trim(RemoveSpace(Replace(Replace(ourString, ",", ""), """", "")))
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            FixStringForTool = ourString
        End Try

    End Function

    ''' <summary>
    ''' Anchored pattern with *, so an empty string returns True. A null string makes Match throw,
    ''' which is caught and gives False.
    ''' </summary>
    Public Function HasHostNameCharsOnly(ByVal str As String) As Boolean

        Try

            Dim exp As New Regex("\A[0-9A-Z-]*\z", RegexOptions.IgnoreCase)
            Return exp.Match(str).Success

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        HasHostNameCharsOnly = False

    End Function

    ''' <summary>
    ''' Checks characters only, not structure: "1..2" and "" both return True.
    ''' </summary>
    Public Function HasIPCharsOnly(ByVal str As String) As Boolean

        Try

            Dim exp As New Regex("\A[0-9.]*\z")
            Return exp.Match(str).Success

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        HasIPCharsOnly = False

    End Function

    ''' <summary>
    ''' Returns False when the string is empty or made entirely of commas and double quotes, and
    ''' True otherwise. For example, "a," gives True and ",," gives False.
    ''' </summary>
    Public Function HasToolStringCharsOnly(ByVal str As String) As Boolean

        Try

            Dim exp As New Regex("\A[,""]*\z")
            Return Not exp.Match(str).Success

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        HasToolStringCharsOnly = False

    End Function

    Public Function IsDefinedAddress(ByVal Addr As String) As Boolean

        Dim ValidAddress As Boolean

        Try

            ValidAddress = False
            If Not String.IsNullOrWhiteSpace(Addr) Then
                If Not Addr = "0.0.0.0" Then
                    ValidAddress = True
                End If
            End If
            Return ValidAddress

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return ValidAddress

    End Function

    ''' <summary>
    ''' The + requires at least one character, so an empty string returns False. [0-9] matches ASCII
    ''' digits only.
    ''' </summary>
    Public Function IsDigitString(ByVal str As String) As Boolean

        Try
            Dim exp As New Regex("\A[0-9]+\z")
            Return exp.Match(str).Success

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        IsDigitString = False

    End Function

    ''' <summary>
    ''' Returns False when the mask is undefined. If either address is undefined, SameSubnet keeps
    ''' its initial True and is returned as is.
    ''' </summary>
    Public Function IsSameSubnet(ByVal IPAddr1 As String, ByVal IPAddr2 As String, ByVal SubnetMask As String) As Boolean

        Dim SameSubnet As Boolean
        Dim Index As Integer
        Dim MaskAddrBytes() As Byte
        Dim IP1AddrBytes() As Byte
        Dim IP2AddrBytes() As Byte

        Try

            SameSubnet = True
            If Not IsDefinedAddress(SubnetMask) Then
                SameSubnet = False
            Else
                If IsDefinedAddress(IPAddr1) And IsDefinedAddress(IPAddr2) Then

                    ' Parse throws on malformed text, which lands in the Catch and returns False.
                    ' FixIP first, so "010" reads as 10, as in ValidIPString, and not as octal 8.
                    Dim IP1Addr As IPAddress = IPAddress.Parse(FixIP(IPAddr1))
                    Dim IP2Addr As IPAddress = IPAddress.Parse(FixIP(IPAddr2))
                    Dim MaskAddr As IPAddress = IPAddress.Parse(FixIP(SubnetMask))

                    IP1AddrBytes = IP1Addr.GetAddressBytes
                    IP2AddrBytes = IP2Addr.GetAddressBytes
                    MaskAddrBytes = MaskAddr.GetAddressBytes

                    ' Parse can accept IPv6 text, such as "::1", which FixIP passes through
                    ' unchanged. That gives 16 bytes, and this bound check turns it into False.
                    If Not IP1AddrBytes.GetUpperBound(0) = 3 Or Not IP2AddrBytes.GetUpperBound(0) = 3 Or Not MaskAddrBytes.GetUpperBound(0) = 3 Then
                        SameSubnet = False
                    Else
                        For Index = 0 To 3
                            If (IP1AddrBytes(Index) And MaskAddrBytes(Index)) <> (IP2AddrBytes(Index) And MaskAddrBytes(Index)) Then
                                SameSubnet = False
                                Exit For
                            End If
                        Next Index
                    End If
                End If
            End If
            Return SameSubnet

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Collapses each run of spaces to a single space and trims both ends, e.g. "  a   b c "
    ''' becomes "a b c". Only the space character is affected; tabs are left as they are.
    ''' </summary>
    Public Function RemoveSpace(ByVal ourString As String) As String

        Dim newString As String
        Dim ourPart As String
        Dim ourSpace As Integer
        Dim ourStr As String
        Dim Done As Boolean

        Try

            newString = ""
            ourPart = ""
            ourStr = Trim(ourString)
            Done = False
            If Len(ourStr) > 0 Then
                Do Until Done = True
                    ourSpace = InStr(1, ourStr, " ")
                    If ourSpace = 0 Then
                        newString = newString & ourStr
                        Done = True
                    Else
                        ' Each pass takes the text before the first space and keeps one space.
                        ' Trimming the remainder drops the rest of that run before the next
                        ' search.
                        ourPart = Mid(ourStr, 1, ourSpace - 1)
                        newString = newString & ourPart & " "
                        ourStr = Trim(Mid(ourStr, ourSpace + 1))
                    End If
                Loop
            End If

            RemoveSpace = Trim(newString)

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            RemoveSpace = ourString
        End Try

    End Function

    ''' <summary>
    ''' Empty input, which Len also reports for Nothing, is valid and leaves ErrMsg empty. The
    ''' checks run in order: length, characters, leading hyphen, trailing hyphen. The first failure
    ''' sets ErrMsg, and the later checks are skipped.
    ''' </summary>
    Public Function ValidHostName(ByVal HostName As String, ByRef ErrMsg As String) As Boolean

        Dim IsValid As Boolean
        Dim Index As Integer
        Dim ourChar As String
        Dim ourLen As Integer

        Try

            IsValid = True
            ErrMsg = String.Empty

            If Len(HostName) > 0 Then

                ' Check length
                If IsValid Then
                    If Len(HostName) > MAX_HOST_NAME_LEN Then
                        IsValid = False
                        ErrMsg = "The Host Name cannot contain more than " & MAX_HOST_NAME_LEN & " characters."
                    End If
                End If

                ' Check for invalid characters
                If IsValid Then
                    ourLen = Len(HostName)
                    For Index = 1 To ourLen
                        ourChar = UCase(Mid(HostName, Index, 1))   ' Get next character
                        ' And binds tighter than Or, so this accepts a digit, an uppercase letter
                        ' (after UCase) or a hyphen. Letters outside A-Z, such as accented ones,
                        ' sort outside the range and fail.
                        If Not (ourChar >= "0" And ourChar <= "9" Or ourChar >= "A" And ourChar <= "Z" Or ourChar = "-") Then
                            IsValid = False
                            ErrMsg = "The Host Name can only contain alphanumeric (a-z, A-Z, 0-9) and hyphen (-) characters."
                            Exit For
                        End If
                    Next Index
                End If

                ' Check for "-" at beginning
                If IsValid Then
                    ' A string of only hyphens, such as "-", passes the character check and is
                    ' caught here.
                    ourChar = UCase(Mid(HostName, 1, 1))   ' Get first character
                    If ourChar = "-" Then
                        IsValid = False
                        ErrMsg = "The Host Name must begin with an alphanumeric character (a-z, A-Z, 0-9)."
                    End If
                End If

                ' Check for "-" at end
                If IsValid Then
                    ourChar = UCase(Mid(HostName, Len(HostName), 1))   ' Get last character
                    If ourChar = "-" Then
                        IsValid = False
                        ErrMsg = "The Host Name must end with an alphanumeric character (a-z, A-Z, 0-9)."
                    End If
                End If

            End If

            Return IsValid

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Defaults to the stricter host-address ranges.
    ''' </summary>
    Public Function ValidIPString(ByVal IPAddr As String) As Boolean
        Return ValidIPString(IPAddr, False)
    End Function

    Public Function ValidIPString(ByVal IPAddr As String, ByVal FullRange As Boolean) As Boolean

        Dim Index As Integer
        Dim ourPart As String
        Dim ourVal, MinVal, MaxVal As Integer
        Dim ValidPart As Boolean
        Dim ValidAddr As Boolean
        Dim IPParts() As String
        Dim BytePart(3) As Integer

        Try

            ValidAddr = False
            If ValidIPSyntax(IPAddr) = True Then
                IPParts = Split(IPAddr, ".")
                If IPParts.Length = 4 Then
                    For Index = 1 To 4
                        ValidPart = False
                        ourPart = IPParts(Index - 1)
                        If Not String.IsNullOrWhiteSpace(ourPart) Then
                            If ourPart.Length >= 1 And ourPart.Length <= 3 Then
                                If IsDigitString(ourPart) = True Then
                                    MinVal = 0
                                    MaxVal = 255
                                    ourVal = CInt(ourPart)
                                    BytePart(Index - 1) = ourVal
                                    If Not FullRange Then
                                        If Index = 1 Then
                                            MinVal = 1
                                            MaxVal = 223
                                        ElseIf Index = 4 Then
                                            MinVal = 1
                                            MaxVal = 254
                                        Else
                                            MinVal = 0
                                            MaxVal = 255
                                        End If
                                    End If
                                    If ourVal >= MinVal And ourVal <= MaxVal Then
                                        If Index = 1 And ourVal = 127 Then
                                            ValidPart = False
                                        Else
                                            ValidPart = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        If ValidPart = False Then
                            Exit For
                        End If
                        ' ValidAddr becomes True only after the fourth octet passes, because any
                        ' failing octet exits the loop first.
                        If Index = 4 Then ValidAddr = True
                    Next
                End If
            End If
            Return ValidAddr

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return ValidAddr

    End Function

    Friend Function ValidIPSyntax(ByVal IPAddr As String) As Boolean

        Dim exp As Regex
        Dim Match As System.Text.RegularExpressions.Match

        Try
            ' In .NET, \d matches any Unicode decimal digit, not just 0-9. The IsDigitString check
            ' in ValidIPString is what limits octets to ASCII digits. A null input throws here and
            ' returns False without being traced.
            exp = New Regex("\A\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}\z")
            Match = exp.Match(IPAddr)
            Return Match.Success
        Catch ex As Exception
        End Try

        ValidIPSyntax = False

    End Function

    ''' <summary>
    ''' Splits on dots with InStr; the last segment is whatever remains, so extra dots make it fail
    ''' IsDigitString. Each octet must be one of the byte values with contiguous high bits set. The
    ''' first octet must be nonzero, and the last may not be 254 or 255, so masks ending in those
    ''' values are rejected. Two further passes then check that the set bits run contiguously across
    ''' octets.
    ''' </summary>
    Public Function ValidSubnetMask(ByVal SubnetMask As String) As Boolean

        Dim ourIndex As Integer
        Dim ourSegIndex As Integer
        Dim ourSegStr As String
        Dim ourSegInt As Integer
        Dim ourPeriod As Integer
        Dim ourStr As String
        Dim ValidAddress As Boolean
        Dim ourSegments(3) As Integer

        Try

            ValidAddress = True
            ourStr = SubnetMask
            For ourIndex = 0 To 3
                ourSegStr = ""
                ourSegInt = 0
                ourPeriod = 0
                If ourIndex = 3 Then
                    ourSegStr = ourStr
                Else
                    ourPeriod = InStr(1, ourStr, ".")
                    ' A result of 0 means there is no dot left, and 1 means the segment is empty,
                    ' as in ".255.0.0".
                    If ourPeriod <= 1 Then
                        ValidAddress = False
                    Else
                        ourSegStr = Mid(ourStr, 1, ourPeriod - 1)
                        ourStr = Mid(ourStr, ourPeriod + 1)
                    End If
                End If
                If ValidAddress = True Then
                    If Len(ourSegStr) < 1 Or Len(ourSegStr) > 3 Then
                        ValidAddress = False
                    Else
                        If Not IsDigitString(ourSegStr) Then
                            ValidAddress = False
                        Else
                            ourSegInt = CInt(ourSegStr)
                            ourSegments(ourIndex) = ourSegInt
                            If ourIndex = 0 And ourSegInt = 0 Then
                                ValidAddress = False
                            ElseIf ourIndex = 3 And (ourSegInt = 254 Or ourSegInt = 255) Then
                                ValidAddress = False
                            ElseIf ourSegInt <> 0 And ourSegInt <> 128 And ourSegInt <> 192 And ourSegInt <> 224 And ourSegInt <> 240 _
                            And ourSegInt <> 248 And ourSegInt <> 252 And ourSegInt <> 254 And ourSegInt <> 255 Then
                                ValidAddress = False
                            End If
                        End If
                    End If
                End If
                If ValidAddress = False Then
                    Exit For
                End If
            Next ourIndex
            If ValidAddress = True Then
                For ourIndex = 1 To 3
                    If Not (ourSegments(ourIndex) = 0) Then
                        For ourSegIndex = 0 To (ourIndex - 1)
                            If Not (ourSegments(ourSegIndex) = 255) Then
                                ValidAddress = False
                                Exit For
                            End If
                        Next
                    End If
                    If ValidAddress = False Then
                        Exit For
                    End If
                Next ourIndex
            End If
            If ValidAddress = True Then
                For ourIndex = 0 To 2
                    If Not (ourSegments(ourIndex) = 255) Then
                        For ourSegIndex = (ourIndex + 1) To 3
                            If Not (ourSegments(ourSegIndex) = 0) Then
                                ValidAddress = False
                                Exit For
                            End If
                        Next
                    End If
                    If ValidAddress = False Then
                        Exit For
                    End If
                Next ourIndex
            End If
            Return ValidAddress

        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
        End Try

        Return False

    End Function

End Module
