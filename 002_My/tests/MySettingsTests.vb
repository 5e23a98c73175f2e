Public Class MySettingsTests

    <Fact>
    Public Sub DefaultsComeFromAttributes()
        Dim s = My.MySettings.Default
        Assert.Equal(30, s.Trial_Period_Days)
        Assert.True(s.CA_Show_Buy)
        Assert.Equal("DualEyes", s.Product_Name)
    End Sub

    <Fact>
    Public Sub UserScopedChangeSurvivesSaveAndReload()
        Dim s = My.MySettings.Default
        Dim original = s.Application_Name
        Try
            s.Application_Name = "Changed by test"
            SaveSettings(s)
            s.Reload()
            Assert.Equal("Changed by test", s.Application_Name)
        Finally
            s.Application_Name = original
            SaveSettings(s)
        End Try
    End Sub

    ' Mono 6.8 writes every setting not set since loading as an empty value
    ' into user.config; setting each one to its own value keeps them.
    Private Shared Sub SaveSettings(s As ApplicationSettingsBase)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            For Each v As SettingsPropertyValue In s.PropertyValues
                v.PropertyValue = v.PropertyValue
            Next
        End If
        s.Save()
    End Sub

End Class
