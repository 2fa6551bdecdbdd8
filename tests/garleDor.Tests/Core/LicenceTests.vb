Imports garleDor.Abstracts
Imports garleDor.Core
Imports Xunit

' The licence level comes from the login's answer: the login sets the user's fields from the
' elements of the server's XML (SerialNumber holds the licence codes), copies the user into
' LoginInfo.AccountInfo, and Master.Start hands that to LicApplication.License, which keeps the
' highest known level among the codes.
Public Class LicenceTests
    <Fact>
    Public Sub TheLevelIsTheHighestKnownCodeOfTheLoginAnswer()
        Dim answer = XDocument.Parse("<Answer><User><SerialNumber Value=""ION200,ION400,ION700"" /><AdvisorAccounts Value=""3"" /></User></Answer>")
        Dim user As New LoginCredentials
        For Each element In answer.Root.Elements.First.Elements
            user.SetPropertyByName(user, element.Name.LocalName, element.Attribute("Value").Value)
        Next
        Dim login As New LoginInfo
        login.AccountInfo.Load(user.Save)

        Dim lic As New LicApplication(Nothing)
        Assert.True(lic.IsPracticeBrokerless)
        lic.License(login)
        Assert.True(lic.IsRobot)
        Assert.True(lic.HasAccessSpecialConditions(LicApplication.EnumLicenseTypes.Robot))
        Assert.False(lic.IsAtLeastMax)
        Assert.Equal(3, lic.AdvisorAccounts)
    End Sub
End Class
