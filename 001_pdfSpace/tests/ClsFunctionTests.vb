Imports pdfSpace

Public Class ClsFunctionTests

    ''' <summary>
    ''' Each pair sits on a boundary and one byte past it: bytes up to 1024, KB up to 1024^3 bytes,
    ''' MB up to 1024^4, GB beyond. So 1025 shows as 1 KB and 1024^3 + 1 as 1,024 MB.
    ''' </summary>
    <Theory>
    <InlineData(1024L, "1,024 B")>
    <InlineData(1025L, "1 KB")>
    <InlineData(1073741824L, "1,048,576 KB")>
    <InlineData(1073741825L, "1,024 MB")>
    <InlineData(1099511627776L, "1,048,576 MB")>
    <InlineData(1099511627777L, "1,024 GB")>
    Public Sub FileSizeChangesUnitAboveEachBoundary(ByVal lngSize As Long, ByVal strExpected As String)
        Assert.Equal(strExpected, clsFunction.GetFileSize(lngSize))
    End Sub

    <Fact>
    Public Sub UnsetDateShowsEmpty()
        ' Nothing passed as a Date is Date.MinValue, the unset value, which must give an empty
        ' string.
        Assert.Equal("", clsFunction.GetDateString(Nothing))
    End Sub

    ''' <summary>
    ''' With or without the folder's trailing backslash, as for a drive root, the join has exactly
    ''' one separator.
    ''' </summary>
    <Theory>
    <InlineData("C:\a", "C:\a\b.pdf")>
    <InlineData("C:\", "C:\b.pdf")>
    Public Sub FilePathJoinsWithOneBackslash(ByVal strFolder As String, ByVal strExpected As String)
        Assert.Equal(strExpected, clsFunction.FilePath(strFolder, "b.pdf"))
    End Sub

    ''' <summary>
    ''' The reader's path set in the settings dialog is used; without it the registry is asked, and
    ''' this machine has no reader registered there.
    ''' </summary>
    <Fact>
    Public Sub AdobePathComesFromSettingsElseRegistry()
        ' Installed before MySettings.Default is first touched, so the settings class can be
        ' built.
        WpfTypesForSettings.Install()
        Dim objSettings = Global.pdfSpace.MySettings.Default
        Try
            objSettings.AdobePath = "C:\Reader\AcroRd32.exe"
            Assert.Equal("C:\Reader\AcroRd32.exe", clsFunction.GetAdobePath())

            objSettings.AdobePath = ""
            Dim ex = Assert.Throws(Of ApplicationException)(Function() clsFunction.GetAdobePath())
            Assert.Equal(Global.pdfSpace.My.Resources.M_AcrobatNotInstalled, ex.Message)
        Finally
            ' The settings object is shared, so the path is reset to empty for later tests.
            objSettings.AdobePath = ""
        End Try
    End Sub

End Class
