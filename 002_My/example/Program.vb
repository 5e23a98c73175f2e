Module Program

    Sub Main(args As String())
        Console.WriteLine("Product_Name:      " & My.Settings.Product_Name)
        Console.WriteLine("Trial_Period_Days: " & My.Settings.Trial_Period_Days)
        Console.WriteLine("CA_Show_Try:       " & My.Settings.CA_Show_Try)

        If args.Length = 0 Then
            Console.WriteLine("Usage: Example.exe <support e-mail>")
            Return
        End If

        My.Settings.Support_Email = args(0)

        ' Mono 6.8 writes every setting not set since loading as an empty value
        ' into user.config; setting each one to its own value keeps them.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            For Each v As SettingsPropertyValue In My.Settings.PropertyValues
                v.PropertyValue = v.PropertyValue
            Next
        End If
        My.Settings.Save()

        My.Settings.Reload()
        Console.WriteLine("Support_Email:     " & My.Settings.Support_Email)
    End Sub

End Module
