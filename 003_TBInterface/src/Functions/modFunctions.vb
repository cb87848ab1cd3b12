Namespace Functions
Public Module modFunctions
    Public Function DongleRequest(SenderKeyName As String) As clsInterfaces.DongleEnum

        Dim Result As clsInterfaces.DongleEnum = clsInterfaces.DongleEnum.None
        ' The prompt shows the upper-cased first character of the computer name, the same
        ' character whose code GetSenderDongleString appends twice, so the expected number differs
        ' between machines.
        Dim DongleKey As String = InputBox("Enter license number for '" & SenderKeyName & "':" & vbCrLf &
                                           "Individual code: '" & My.Computer.Name.ToUpper.Substring(0, 1) & "'")
        ' An empty or cancelled entry returns None at once, without the confirmation message
        ' below.
        If String.IsNullOrEmpty(DongleKey) Then Return Result
        If DongleKey = GetSenderDongleString(SenderKeyName) Then
            Result = clsInterfaces.DongleEnum.Normal

        Else

            ' Demo is set before the nested check, so a wrong second code still leaves Demo, and
            ' only the two fixed codes entered in order give Advanced.
            Result = clsInterfaces.DongleEnum.Demo
            If DongleKey = "<MASTER_CODE>" Then
                DongleKey = InputBox("Enter now second code:")
                If DongleKey = "<ADVANCED_CODE>" Then Result = clsInterfaces.DongleEnum.Advanced

            Else
                Result = clsInterfaces.DongleEnum.Demo

            End If

        End If

        MsgBox("Value set to: " & Result.ToString & vbCrLf & vbCrLf &
               "Perhaps software restart required!")
        Return Result

    End Function



    Private Function GetSenderDongleString(SenderName As String) As String

        ' This default is kept only when SenderName is null or empty; it then becomes
        ' "1038-6150-1667-3401-" followed by the computer-name code.
        Dim result As String = "1038-6150-1667-3401"
        If Not String.IsNullOrEmpty(SenderName) Then
            Dim PointInsert As Boolean = False
            Dim max As Integer = 8
            result = ""
            ' The name is read backwards from its last character, at most max + 1 = 9 characters.
            ' For example, "Cam" gives the codes of "M", "A" and "C" (77, 65, 67) and the text
            ' "7765-67".
            For i As Integer = SenderName.Length - 1 To Math.Max(0, SenderName.Length - 1 - max) Step -1
                result &= Asc(SenderName.ToUpper.Substring(i, 1))
                ' Toggling adds a dash after every second character code, so the codes come in
                ' pairs.
                PointInsert = Not PointInsert
                If Not PointInsert Then result &= "-"
            Next
        End If

        If Not result.EndsWith("-") Then result &= "-"
        ' Continuing the example on a computer whose name starts with "p", "7765-67-" gets 80
        ' twice, giving "7765-67-8080".
        result &= Asc(My.Computer.Name.ToUpper.Substring(0, 1)) & Asc(My.Computer.Name.ToUpper.Substring(0, 1))
        Return result

    End Function

End Module
End Namespace
