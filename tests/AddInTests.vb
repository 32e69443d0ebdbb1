''' <summary>
''' The add-in's jobs, in the Excel stand-in that loads it as Excel does, on the settings and licence
''' that its installer made.
''' </summary>
Public Class AddInTests
    ''' <summary>
    ''' The whole value must be at least 40 Base64 characters plus up to two '=' pads, so plain
    ''' text, an empty cell or text with spaces fails.
    ''' </summary>
    Private Const Base64Cell As String = "^[A-Za-z0-9+/]{40,}={0,2}$"

    <Fact>
    Public Sub LoadsShowsTheRibbonAndUnloadsAtQuit()
        Installed()
        Dim sOut As String = Excel("ribbon")
        Assert.Contains("ribbon: passPhrase editBox enabled=true", sOut)
        Assert.Contains("ribbon: btnEncrypt button enabled=true", sOut)
        Assert.Contains("ribbon: btnSettings button enabled=true", sOut)
        Assert.Contains("addin: xcellencrypt.connect unloaded", sOut)
    End Sub

    <Fact>
    Public Sub ALoadErrorIsShownAndTheAddInUnloads()
        Installed()
        ' The attribute is cleared first because writing over a read-only file throws. A licence
        ' with only a type gives error 203.
        File.SetAttributes(SetFold & "/license.xml", FileAttributes.Normal)
        File.WriteAllText(SetFold & "/license.xml", "<license><LicenseType>Full</LicenseType></license>")
        Dim sOut As String = Excel("press OK", "press Cancel")
        Assert.Contains("dialog: xCELLencrypt: Your xCELLencrypt license is not valid. [203]", sOut)
        Assert.Contains("dialog: xCELLencrypt Settings", sOut)
        Assert.Contains("0 ribbon controls", sOut)
        ' With user.dat gone, the load reports error 101 and again makes no controls.
        File.Delete(SetFold & "/user.dat")
        sOut = Excel("press OK")
        Assert.Contains("Unable to read your xCELLencrypt settings file. [101]", sOut)
        Assert.Contains("0 ribbon controls", sOut)
    End Sub

    <Fact>
    Public Sub TheTypedPasswordIsKeptAndShownAsStars()
        Installed()
        ' The nine-character password shows as eight stars, so the box reveals neither the text
        ' nor its length.
        Assert.Contains("ribbon: passPhrase editBox enabled=true label=""Password"" text=********", Excel("type passPhrase my secret"))
    End Sub

    <Fact>
    Public Sub EncryptTurnsTheSelectedCellsIntoBase64AndLeavesEmptyCells()
        Installed()
        ' The first click, with no password yet, is refused and OK closes its message. The second
        ' click, after typing pw, encrypts.
        Dim sOut As String = Excel("put A1 hello", "put A2 123", "put A4 =A2*2", "select A1:A4", "click btnEncrypt", "press OK",
                                   "type passPhrase pw", "click btnEncrypt", "show A1:A4")
        Assert.Contains("dialog: xCELLencrypt: You must enter a Password to Encrypt data.", sOut)
        For Each sCell As String In {"A1", "A2", "A4"}
            Assert.Matches(Base64Cell, Cell(sOut, sCell).Single)
        Next
        Assert.Equal("", Cell(sOut, "A3").Single)
        ' Both clicks count, the refused one included: two clicks give 02.
        Assert.Equal("02", Settings()("TryCnt"))
    End Sub

    <Fact>
    Public Sub DecryptBringsTheCellsBackInALaterSessionWithTheSamePasswordOnly()
        Installed()
        Dim sLong As String = New String("."c, 300)
        ' B1 holds 300 dots, so a long value also makes the round trip within A1:B2.
        Dim sOut As String = Excel("put A1 hello", "put B2 =A1&""!""", "put B1 " & sLong, "select A1:B2", "type passPhrase pw", "click btnEncrypt", "show A1:B2")
        Dim sA1 As String = Cell(sOut, "A1").Single, sB2 As String = Cell(sOut, "B2").Single, sB1 As String = Cell(sOut, "B1").Single
        Assert.Matches(Base64Cell, sB1)
        ' A new Excel run tries the wrong password first, with B1 not put back. It then restores
        ' all three cells and decrypts them with pw.
        sOut = Excel("put A1 " & sA1, "put B2 " & sB2, "select A1:B2", "type passPhrase wrong", "click btnDecrypt", "press OK", "press OK", "show A1:B2",
                     "put A1 " & sA1, "put B2 " & sB2, "put B1 " & sB1, "select A1:B2", "type passPhrase pw", "click btnDecrypt", "show A1:B2")
        ' Index 0 is the show after the wrong password, index 1 the show after pw.
        Assert.NotEqual("hello", Cell(sOut, "A1")(0))
        Assert.NotEqual("=A1&""!""", Cell(sOut, "B2")(0))
        Assert.Equal("hello", Cell(sOut, "A1")(1))
        Assert.Equal("=A1&""!""", Cell(sOut, "B2")(1))
        Assert.Equal(sLong, Cell(sOut, "B1")(1))
    End Sub

    <Fact>
    Public Sub AWholeColumnRowOrSheetSelectsItsDataBlockFirst()
        Installed()
        ' B:B shrinks to B2:B4, row 3 to B3, and the sheet to B2:D9, the block spanning all filled
        ' cells. The row decrypt restores B3 and the sheet decrypt restores B2 and B4; D9 was
        ' never encrypted.
        Dim sOut As String = Excel("put B2 a", "put B3 b", "put B4 c", "put D9 d", "type passPhrase pw",
                                   "select B:B", "click btnEncrypt", "selection",
                                   "select 3:3", "click btnDecrypt", "selection",
                                   "select all", "click btnDecrypt", "press OK", "press OK", "selection", "show A1:D9")
        Assert.Contains("selection: B2:B4", sOut)
        ' The line feed keeps a longer range starting with B3 from matching.
        Assert.Contains("selection: B3" & vbLf, sOut)
        Assert.Contains("selection: B2:D9", sOut)
        Assert.Equal({"a", "b", "c", "d"}, {Cell(sOut, "B2").Single, Cell(sOut, "B3").Single, Cell(sOut, "B4").Single, Cell(sOut, "D9").Single})
    End Sub

    <Fact>
    Public Sub TheSettingsDialogSavesKeyFileModeAndThePasswordBoxFollows()
        Installed()
        Dim sKey As String = Work & "/mode1.key"
        ' The second dialog picks password mode but Cancel discards it, so both ribbon prints show
        ' the box disabled.
        Dim sOut As String = Excel("click btnSettings", "set rdoKeyFile true", "set txtKeyFile " & sKey, "press btnCreate", "press OK", "ribbon",
                                   "click btnSettings", "set rdoPassword true", "press Cancel", "ribbon")
        Assert.Equal(2, sOut.Split(vbLf).Count(Function(s) s.StartsWith("ribbon: passPhrase editBox enabled=false")))
        Assert.Equal("1", Settings()("EncWithKey"))
        Assert.Equal(sKey, Settings()("EncKeyFile"))
        Assert.Equal(32, New FileInfo(sKey).Length)
        Excel("click btnSettings", "set rdoPassword true", "press OK", "ribbon")
        Assert.Contains("ribbon: passPhrase editBox enabled=true", Excel("ribbon"))
        Assert.Equal("0", Settings()("EncWithKey"))
    End Sub

    <Theory>
    <InlineData("rdoKeyFile")>
    <InlineData("rdoKeyFileProtected")>
    Public Sub AKeyFileEncryptsAndDecryptsAlsoInALaterSession(ByVal sMode As String)
        Installed()
        ' The second Excel run has only the saved settings and the key file to decrypt with; no
        ' password is typed.
        Dim sOut As String = Excel("click btnSettings", "set " & sMode & " true", "set txtKeyFile " & Work & "/my.key", "press btnCreate", "press OK",
                                   "put C3 secret data", "select C3", "click btnEncrypt", "show C3")
        Dim sC3 As String = Cell(sOut, "C3").Single
        Assert.Matches(Base64Cell, sC3)
        Assert.Equal({"secret data"}, Cell(Excel("put C3 " & sC3, "select C3", "click btnDecrypt", "show C3"), "C3"))
    End Sub

    <Fact>
    Public Sub AKeyFileOfAnotherComputerAMissingOrAnUnusableOneIsRefused()
        Installed()
        Dim sKey As String = Work & "/protected.key"
        ' The add-in reads the computer ID from the start of a protected key file and quotes it
        ' when refusing.
        Excel("click btnSettings", "set rdoKeyFileProtected true", "set txtKeyFile " & sKey, "press btnCreate", "press OK")
        Dim b() As Byte = File.ReadAllBytes(sKey)
        Text.Encoding.ASCII.GetBytes("AAAAA-BBBBB-CCCCC-DDDDD-EEEEE").CopyTo(b, 0)
        File.WriteAllBytes(sKey, b)
        Dim sOut As String = Excel("put A1 x", "select A1", "click btnEncrypt", "press OK", "show A1")
        Assert.Contains("This key file has been protected on computer: AAAAA-BBBBB-CCCCC-DDDDD-EEEEE", sOut)
        Assert.Equal({"x"}, Cell(sOut, "A1"))
        File.Delete(sKey)
        sOut = Excel("put A1 x", "select A1", "click btnEncrypt", "press OK", "show A1")
        Assert.Contains("Unable to locate key file.", sOut)
        Assert.Equal({"x"}, Cell(sOut, "A1"))
        ' A 207-byte file replaces the deleted key. Plain key-file mode is chosen and the saved
        ' path is kept, so encrypting with it fails.
        File.WriteAllBytes(sKey, New Byte(206) {})
        sOut = Excel("click btnSettings", "set rdoKeyFile true", "press OK", "put A1 x", "select A1", "click btnEncrypt", "press OK", "show A1")
        Assert.Contains("dialog: xCELLencrypt: Error encrypting data.", sOut)
        Assert.Equal({"x"}, Cell(sOut, "A1"))
    End Sub

    <Fact>
    Public Sub TheTrialEndsAtTheLicencesRestriction()
        NewMachine()
        ' The licence is put in Work, the current folder, where setup picks it up, so its
        ' restriction of 2 is installed.
        File.WriteAllText(Work & "/license.xml", "<license><LicenseType>Trial</LicenseType><TrialRestriction>2</TrialRestriction></license>")
        Setup("btnInstall")
        Dim sOut As String = Excel("put A1 x", "select A1", "type passPhrase pw", "click btnEncrypt", "click btnDecrypt", "click btnEncrypt",
                                   "click btnDecrypt", "click btnEncrypt", "press OK", "press Cancel", "ribbon", "show A1")
        ' VB has no backslash escapes, so the expected text contains literal backslash-n pairs.
        Assert.Contains("trial period has expired." & "\n\nPlease purchase a license to continue use or uninstall the application. [202]", sOut)
        Assert.Contains("dialog: xCELLencrypt Settings", sOut)
        Assert.Contains("ribbon: btnEncrypt button enabled=false", sOut)
        Assert.Contains("ribbon: btnDecrypt button enabled=false", sOut)
        Assert.Equal({"x"}, Cell(sOut, "A1"))
        Dim dictSettings As Dictionary(Of String, String) = Settings()
        ' Five clicks leave the count at the restriction, 02, and LicRestrict is not written to
        ' the settings.
        Assert.Equal("02", dictSettings("TryCnt"))
        Assert.False(dictSettings.ContainsKey("LicRestrict"))
        Assert.Equal(xeSetup.modGetSystemInfo.generateMachineID, dictSettings("MachineID"))
    End Sub

    <Fact>
    Public Sub ClosingTheWorkbookForgetsThePassword()
        Installed()
        Dim sOut As String = Excel("type passPhrase pw", "close", "ribbon", "put A1 x", "select A1", "click btnEncrypt", "press OK")
        ' The text ends right after text=, so closing the workbook emptied the box and the next
        ' encrypt asks for a password again.
        Assert.Contains("ribbon: passPhrase editBox enabled=true label=""Password"" text=" & vbLf, sOut)
        Assert.Contains("You must enter a Password to Encrypt data.", sOut)
    End Sub
End Class
