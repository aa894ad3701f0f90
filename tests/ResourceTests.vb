Imports BaseClasses.Resources

''' <summary>
''' The library's messages (RU) and the application's (AppResources), from the site's
''' App_GlobalResources in a hosted test application.
''' </summary>
Public Class ResourceTests

    <Fact>
    Public Sub MessagesComeFromTheLibraryResourcesWithTheirNamedValues()
        If RunHosted(Me, NameOf(MessagesComeFromTheLibraryResourcesWithTheirNamedValues)) Then Return
        Assert.Equal("*****", RU.GetStdMsg(RU.StdMsg.MaskedPasswordText))
        Assert.Equal("The connection string Nope is missing from the configuration.", RU.GetErrMsg_MissingConnectionString("Nope"))
        Assert.Equal("The URL parameter id must be a whole number.", RU.GetWrnMsg_MissingUrlParam_Int("id"))
        Assert.Empty(RU.ValidatePredefinedResources())
    End Sub

    <Fact>
    Public Sub TheApplicationResourcesComeFirstAndAMissingKeyIsNothing()
        If RunHosted(Me, NameOf(TheApplicationResourcesComeFirstAndAMissingKeyIsNothing)) Then Return
        Assert.Equal("The user name or password is not correct.", RU.GetString("SignInRefused"))
        Assert.Equal("The user name or password is not correct.", AppResources.GetResourceValue("SignInRefused", Nothing))
        Assert.Null(RU.GetString("NoSuchKey"))
        ' The application lookup gives the key itself back.
        Assert.Equal("NoSuchKey", AppResources.GetResourceValue("NoSuchKey", Nothing))
    End Sub

End Class
