Imports System.Globalization
Imports BELREDOR.Common
Imports Xunit

Public Class CommonTests

    <Fact>
    Public Sub LogData_WritesErrorsAndTraceIntoTheLogFolder()
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Modcommon.PRODUCT_NAME, "Logs")
        Dim mark = Guid.NewGuid().ToString("N")
        Func.LogData("*** Error in test " & mark, New InvalidOperationException("boom"))
        TraceLog.Write("Desk-Send ", Encoding.UTF8.GetBytes(mark))
        Assert.Contains("*** Error in test " & mark & ": boom", File.ReadAllText(Path.Combine(folder, Modcommon.PRODUCT_NAME & ".log")))
        Assert.Contains("Desk-Send " & mark, File.ReadAllText(Path.Combine(folder, "Trace_" & Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & ".log")))
    End Sub

    <Fact>
    Public Sub FileNames_TrimmedMadeUniqueAndStoredWithoutApostrophes()
        Dim longName = New String("a"c, 60) & ".pdf"
        Assert.Equal(New String("a"c, 50) & "(2).pdf", Func.GetTrimFileName(longName, "2"))
        Assert.Equal("short.pdf", Func.GetTrimFileName("short.pdf", "2"))

        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Func.CreateDir(dir)
        Dim target = Path.Combine(dir, "report.txt")
        Assert.Equal("report.txt", Func.CheckFilename(target))
        File.WriteAllText(target, "x")
        File.WriteAllText(Path.Combine(dir, "report (1).txt"), "x")
        Assert.Equal("report (2).txt", Func.CheckFilename(target))
        Func.DeleteDir(dir)
        Assert.False(Directory.Exists(dir))

        Dim stored = Func.ConvertCharacterToHTML("Ann's ’plan’.doc")
        Assert.DoesNotContain("'", stored)
        Assert.Equal("Ann's ’plan’.doc", Func.ConvertHTMLToCharacter(stored))
        Assert.Equal("Sales", Func.ConvertToGroupName("Sales (12)"))
        Assert.Equal("Sales", Func.ConvertToGroupName("Sales"))
    End Sub

    <Fact>
    Public Sub TextRules_RightToLeftAndSizes()
        Assert.True(Func.IsRTL("שלום world"))
        Assert.False(Func.IsFullRTL("שלום world"))
        Assert.True(Func.IsFullRTL("مرحبا بالعالم 123"))
        Assert.False(Func.IsFullRTL("hello"))
        Assert.Equal("512 Bytes", Func.HRSize(512))
        Assert.Equal("1.5 KB", Func.HRSize(1536).Replace(",", "."))
        Assert.Equal("2.0 MB", Func.HRSize(2097152).Replace(",", "."))
        Assert.NotEqual(Func.GetUniqueAlphaNumericID(), Func.GetUniqueAlphaNumericID())
    End Sub

    <Fact>
    Public Sub Dates_FullDateReadsBackAndCultureDatesParse()
        Dim sent As New Date(2025, 12, 31, 23, 59, 58)
        Assert.Equal(sent, Modcommon.ToDateTime(Modcommon.ToFullDate(sent)))
        Assert.Equal(New Date(2025, 12, 31), Modcommon.ConvertDateString(New CultureInfo("de-DE"), "31.12.2025"))
        Assert.Equal("#0078D4", Modcommon.FromColor(Modcommon.ToColor("#0078D4")))
    End Sub

    <Fact>
    Public Sub Template_DarkThemePicksDarkValuesAndReadableText()
        Try
            Template.IS_DARK_THEME = True
            Template.FORE_COLOR = Color.FromArgb(230, 230, 230)
            Assert.Equal("task1g.png", Func.GetTemplateValue("task_board.png", "task1g.png"))
            Assert.Equal("minimal", Func.GetCustomScrollbarTheme())
            Assert.Equal("Arial|10|#E6E6E6|B", Template.ReplaceTemplateForeColor("Arial|10|Black|B"))
            Assert.Equal("Arial|10|#FF0000|B", Template.ReplaceTemplateForeColor("Arial|10|#FF0000|B"))
            Assert.Equal("Arial", Template.ReplaceTemplateForeColor("Arial"))
        Finally
            Template.IS_DARK_THEME = False
        End Try
        Assert.Equal("task_board.png", Func.GetTemplateValue("task_board.png", "task1g.png"))
    End Sub

    <Fact>
    Public Sub Packet_EncryptsFileBytesThatOnlyTheSameKeyOpens()
        Dim iv = "0123456789abcdef"
        Dim sealedBytes = New BELREDOR.Common.Packet("file-key", iv).Pack("report body")
        Assert.NotEqual("report body", Encoding.UTF8.GetString(sealedBytes))
        Assert.Equal("report body", Encoding.UTF8.GetString(New BELREDOR.Common.Packet("file-key", iv).UnPack(sealedBytes)))
        Assert.NotEqual("report body", Encoding.UTF8.GetString(New BELREDOR.Common.Packet("other-key", iv).UnPack(sealedBytes)))
    End Sub

    <Fact>
    Public Sub ConfigMaster_ReadsOptionsFromLsCfg()
        Dim cfg = ConfigMaster.GetPath()
        Dim existed = File.Exists(cfg)
        Dim saved = If(existed, File.ReadAllText(cfg), Nothing)
        Try
            File.WriteAllText(cfg, "<ConfigOpt><VoiceCodec>opus</VoiceCodec></ConfigOpt>")
            Assert.Equal("opus", ConfigMaster.ReadByName(ConfigMasterOptTypes.VoiceCodec))
            Assert.Equal("wav", ConfigMaster.ReadByName(ConfigMasterOptTypes.VoiceRecord, "wav"))
        Finally
            If existed Then File.WriteAllText(cfg, saved) Else File.Delete(cfg)
        End Try
    End Sub

End Class
