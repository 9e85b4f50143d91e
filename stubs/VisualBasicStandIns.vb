' Stand-ins for two members of Visual Basic's run-time library that throw PlatformNotSupportedException on .NET on Linux.
' This module stands in the global namespace, so the unchanged calls in clsPGConnection.vb find it before Microsoft.VisualBasic.
Public Module VisualBasicStandIns

    ' No message box without Windows Forms: the title and prompt go to standard error, and the answer is OK.
    Public Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
        Console.Error.WriteLine(Title & ": " & Prompt)
        Return MsgBoxResult.Ok
    End Function

    ' Proper case: every letter lower case but the first of each word, which is upper case.
    Public Function StrConv(ByVal str As String, ByVal Conversion As VbStrConv, Optional ByVal LocaleID As Integer = 0) As String
        If Conversion <> VbStrConv.ProperCase Then Return Strings.StrConv(str, Conversion, LocaleID)
        Dim chars() As Char = str.ToLower().ToCharArray()
        For i As Integer = 0 To chars.Length - 1
            If i = 0 OrElse Char.IsWhiteSpace(chars(i - 1)) Then chars(i) = Char.ToUpper(chars(i))
        Next
        Return New String(chars)
    End Function

End Module
