''' <summary>
''' The settings: CIniData over CIniFile, and CIniFile's typed reads and writes.
''' </summary>
Public Class IniTests

    <Fact>
    Public Sub IniDataReadsEverySectionAndDefaultsWithoutAFile()
        ' The lower-case "[application]" still matches, so section names are compared without
        ' regard to case. AutoActiveRetryCount is left out to check its default.
        WriteIni("[application]", "LogFilePath=logs\data.log", "AutoActiveWaitTimeSec=30", "AutoActiveType=1",
                 "[Network]", "ServerFlag=False", "ClientFlag=True", "Host=127.0.0.2", "Port=51000",
                 "[Player_1]", "Caption=Alice", "HotKey=Control, F2", "DataFormat=Set,{0},{1}", "VID=P1",
                 "[Player_2]", "Caption=Bob",
                 "[Player_4]", "Caption=Dave")
        Dim iniData As New CIniData
        iniData.LoadINIFile()
        With iniData.SectionApplication
            ' The relative path "logs\data.log" comes back rooted at the application's base
            ' folder.
            Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs", "data.log"), .LogFilePath)
            Assert.Equal(30, .AutoActiveWaitTimeSec)
            Assert.Equal(CActivationWindow.EAutoActiveType.ForegroundWindow, .AutoActiveType)
            Assert.Equal(3, .AutoActiveRetryCount)
        End With
        With iniData.SectionNetwork
            Assert.False(.ServerFlag)
            Assert.True(.ClientFlag)
            Assert.Equal("127.0.0.2", .Host)
            Assert.Equal(51000, .Port)
        End With
        Dim players As List(Of CIniData.CSectionPlayer_N) = iniData.SectionPlayerList
        ' Dave is not read: Player_3 is missing, which ends the list before Player_4.
        Assert.Equal({"Alice", "Bob"}, players.Select(Function(player) player.Caption))
        ' "Control, F2" parses as the two Keys flags combined.
        Assert.Equal(Keys.Control Or Keys.F2, players(0).HotKey)
        Assert.Equal("Set,{0},{1}", players(0).DataFormat)
        Assert.Equal("P1", players(0).VID)
        ' Bob's section sets only Caption, so the other three keep the CSectionPlayer_N defaults.
        Assert.Equal(Keys.None, players(1).HotKey)
        Assert.Equal("ChangePlayer,{0},{1}", players(1).DataFormat)
        Assert.Equal("{PlayerSelector}", players(1).VID)

        File.Delete(IniPath)
        ' A new object is needed, because reads fall back to current values and a reused one would
        ' keep the first load's settings.
        iniData = New CIniData
        iniData.LoadINIFile()
        Assert.Equal("", iniData.SectionApplication.LogFilePath)
        Assert.Equal(0, iniData.SectionApplication.AutoActiveWaitTimeSec)
        Assert.False(iniData.SectionNetwork.ServerFlag Or iniData.SectionNetwork.ClientFlag)
        Assert.Equal("127.0.0.1", iniData.SectionNetwork.Host)
        Assert.Equal(50000, iniData.SectionNetwork.Port)
        Assert.Empty(iniData.SectionPlayerList)
    End Sub

    <Fact>
    Public Sub IniFileReadsTypedValues()
        Dim iniPath As String = Path.Combine(Path.GetTempPath(), "typed.ini")
        File.WriteAllLines(iniPath, {"[Values]", "Number = 12px", "Overflow=3000000000", "Yes=yes", "No=0", "On=On", "Off=Off", "Long=abcdef",
                                     "Argb=-16776961", "Hex=&H0000FF", "Hex0x=0x00FF00", "Rgb=64,128,255", "Name=Red", "Bad=nocolour",
                                     "File=sub\data.txt"})
        Dim iniFile As New CIniFile(iniPath)
        ' Section and key match without regard to case, the spaces around "=" are dropped, and the
        ' leading digits of "12px" give 12.
        Assert.Equal(12, iniFile.GetINIValue("VALUES", "number", 0))
        ' 3000000000 is above Integer.MaxValue (2147483647) and reads as 0, not as the default 5.
        Assert.Equal(0, iniFile.GetINIValue("Values", "Overflow", 5))
        Assert.Equal(7, iniFile.GetINIValue("Values", "Missing", 7))
        Assert.Equal(7, iniFile.GetINIValue("NoSuchSection", "Number", 7))
        Assert.True(iniFile.GetINIValue("Values", "Yes", False))
        Assert.False(iniFile.GetINIValue("Values", "No", True))
        Assert.True(iniFile.GetINIValue("Values", "On", False))
        Assert.False(iniFile.GetINIValue("Values", "Off", True))
        ' The last argument, 4, lets through only three characters of "abcdef".
        Assert.Equal("abc", iniFile.GetINIValue("Values", "Long", "", 4))

        ' -16776961 is &HFF0000FF as a signed ARGB value: alpha 255 and blue 255, which is
        ' Color.Blue. Colours are compared through ToArgb, because a named Color is not Equal to
        ' the same value built from numbers.
        Assert.Equal(Color.Blue.ToArgb(), iniFile.GetINIColor("Values", "Argb", Color.Black).ToArgb())
        ' A hex value without alpha is read with red in the lowest byte, so &H0000FF is opaque
        ' red, while 0x00FF00 (either prefix) is lime.
        Assert.Equal(Color.Red.ToArgb(), iniFile.GetINIColor("Values", "Hex", Color.Black).ToArgb())
        Assert.Equal(Color.Lime.ToArgb(), iniFile.GetINIColor("Values", "Hex0x", Color.Black).ToArgb())
        ' Three comma-separated numbers are red, green and blue.
        Assert.Equal(Color.FromArgb(64, 128, 255), iniFile.GetINIColor("Values", "Rgb", Color.Black))
        Assert.Equal(Color.Red.ToArgb(), iniFile.GetINIColor("Values", "Name", Color.Black).ToArgb())
        ' Text that is no colour, like a missing key, returns the default itself.
        Assert.Equal(Color.Black, iniFile.GetINIColor("Values", "Bad", Color.Black))
        Assert.Equal(Color.Black, iniFile.GetINIColor("Values", "Missing", Color.Black))

        Dim dataPath As String = iniFile.GetINIFilePath("Values", "File", "")
        Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sub", "data.txt"), dataPath)
        ' GetINIFilePath also creates the folder of the path it returns.
        Assert.True(Directory.Exists(Path.GetDirectoryName(dataPath)))
    End Sub

    <Fact>
    Public Sub IniFileWritesInPlaceAndKeepsItsNeighbours()
        Dim iniPath As String = Path.Combine(Path.GetTempPath(), "write.ini")
        File.WriteAllLines(iniPath, {"; settings", "[A]", "X = 1", "Y=2", "", "[B]", "Z=3"})
        Dim iniFile As New CIniFile(iniPath)
        ' "a" and "x" find "[A]" and "X = 1". The line is rewritten as "x=10", with the spelling
        ' passed in and no spaces.
        Assert.True(iniFile.SetINIValue("a", "x", 10))
        ' A new key goes after the last entry of [A], before the blank line; a new section goes at
        ' the end of the file.
        Assert.True(iniFile.SetINIValue("A", "New", True))
        Assert.True(iniFile.SetINIValue("C", "W", "text"))
        Assert.Equal({"; settings", "[A]", "x=10", "Y=2", "New=True", "", "[B]", "Z=3", "[C]", "W=text"}, File.ReadAllLines(iniPath))
        Assert.Equal(10, iniFile.GetINIValue("A", "X", 0))
        Assert.True(iniFile.GetINIValue("A", "New", False))
        Assert.Equal("text", iniFile.GetINIValue("C", "W"))

        File.Delete(iniPath)
        ' With the file deleted, SetINIValue creates it again, and a Double reads back unchanged.
        Assert.True(iniFile.SetINIValue("D", "V", 1.5))
        Assert.Equal(1.5, iniFile.GetINIValue("D", "V", 0.0))
    End Sub

End Class
