' Example: checks one licence file and prints what the check hands back.
' Arguments: LizFilePath ProductKey ShowMsg DBInstallDate(dd.MM.yyyy) WithFileName
Module Program

    Sub Main(args As String())
        Dim Check As New talbeZa.CheckLizenz(args(0), CInt(args(1)), CBool(args(2)),
                                             Date.ParseExact(args(3), "dd.MM.yyyy", Nothing), CBool(args(4)))
        If Check.LizenzInfos Is Nothing Then
            Console.WriteLine("LizenzInfos is Nothing")
            Return
        End If
        For Each Info In Check.LizenzInfos.GetType().GetProperties()
            Console.WriteLine(Info.Name & ": " & CStr(Info.GetValue(Check.LizenzInfos)))
        Next
    End Sub

End Module
