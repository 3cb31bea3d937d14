Imports EarthSoft.EDP
Imports Xunit

Public Class ErrorReportingTests

    ' The handler's texts, the base text for a code it has no Case for, and the Err
    ' setter's warnings.
    <Fact>
    Public Sub ErrorMessageAndSeverities()
        Dim handler As New WELVORAHandler
        Assert.Equal("Error: Sample must have related test/result.", handler.ErrorMessage(EddErrors.Err4))
        Assert.Equal("Error: Rule Err64 is not met.", handler.ErrorMessage(EddErrors.Err64))

        handler.Err = New EddError(String.Empty, handler)
        For Each code As EddErrors In {EddErrors.Err26, EddErrors.Err186, EddErrors.Err189, EddErrors.Err192}
            Assert.Equal(EddError.ErrorStatus.WARNING, handler.Err.Status(code))
        Next
        Assert.Equal(EddError.ErrorStatus.ERROR, handler.Err.Status(EddErrors.Err25))
    End Sub

End Class
