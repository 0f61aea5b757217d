''' <summary>
''' One test a key of the menu, through Module1.LoadFiles with the mode that Main passes for it.
''' Module1 keeps its state in shared fields, so every test stays in this class and none run at once.
''' </summary>
Public Class Module1Tests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' Relative paths such as DOCTOR_AIML.log in later tests resolve inside the temporary
        ' folder because the current directory is set here.
        Directory.SetCurrentDirectory(folder)
        ' As Main does, so that logs can open DOCTOR_AIML.log.
        Module1.sw.Close()
        Module1.strPath = folder
        ' Empty standard input makes any console read return Nothing at once instead of waiting
        ' for a key.
        Console.SetIn(New StringReader(""))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so the .aiml files and the log go with the folder.
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Pattern and template are inserted unescaped, so tests can embed markup such as srai or bot
    ''' tags.
    ''' </summary>
    Private Shared Function Cat(pattern As String, template As String) As String
        Return "<category><pattern>" & pattern & "</pattern><template>" & template & "</template></category>"
    End Function

    ''' <summary>
    ''' Overwrites the file with the given categories wrapped in one aiml root.
    ''' </summary>
    Private Sub Write(name As String, ParamArray categories() As String)
        File.WriteAllText(Path.Combine(folder, name), "<aiml>" & String.Concat(categories) & "</aiml>")
    End Sub

    Private Function Read(name As String) As String
        Return File.ReadAllText(Path.Combine(folder, name))
    End Function

    Private Function Log() As String()
        Return File.ReadAllLines(Path.Combine(folder, "DOCTOR_AIML.log"))
    End Function

    <Fact>
    Public Sub R_ReportsDuplicatesThenOrphanSrai()
        ' HELLO appears twice, and GREETINGS * points to HOWDY, which has no pattern. WHAT'S-NEW
        ' is defined in b.aiml, so only the GREETINGS * line should be reported as an orphan.
        Write("a.aiml", Cat("HELLO", "Hi"), Cat("HELLO", "Hi"), Cat("hi.", "<srai>HELLO</srai>"), Cat("GREETINGS *", "<srai>HOWDY <star/></srai>"))
        Write("b.aiml", Cat("WHAT'S UP-DOC", "<srai>WHAT'S-NEW</srai>"), Cat("WHAT'S-NEW", "Not much"))
        Module1.LoadFiles("rapport")
        Dim lines = Log()
        Assert.Contains("pattern:HELLO", lines)
        Assert.Contains("Wahoo there is redondancies, please fix them", lines)
        Assert.Equal("a.aiml > GREETINGS *", Assert.Single(lines, Function(l) l.Contains(" > ")))
        Assert.Contains("Wahoo there is too much srai orphans, please fix it !", lines)

        ' Adding a HOWDY * pattern gives the earlier orphan its target.
        Write("c.aiml", Cat("HOWDY *", "Howdy"))
        ' Removing the log makes the second run's lines the only ones read back.
        File.Delete("DOCTOR_AIML.log")
        Module1.LoadFiles("rapport")
        lines = Log()
        ' Three files are counted: a.aiml, b.aiml and c.aiml.
        Assert.Contains("3 Files loaded with a lot of succes", lines)
        Assert.Contains("No orphans, all is clean !", lines)
    End Sub

    <Fact>
    Public Sub I_IndentsTheFile()
        Write("a.aiml", Cat("HELLO", "Hi"))
        Module1.LoadFiles("indentation")
        Assert.Contains("  <category>", File.ReadAllLines(Path.Combine(folder, "a.aiml")))
        Assert.Contains("a.aiml > MODIFICATIONS OK", Log())
    End Sub

    <Fact>
    Public Sub U_TurnsPatternsToUpperCase()
        ' The second pattern checks that the trailing dot is dropped while the bot element
        ' survives, written back with a space before its closing slash.
        Write("a.aiml", Cat("hello there", "Hi"), Cat("hi.<bot name=""name""/>", "Hi"))
        Module1.LoadFiles("ucase")
        Dim text = Read("a.aiml")
        Assert.Contains("<pattern>HELLO THERE</pattern>", text)
        Assert.Contains("<pattern>HI<bot name=""name"" /></pattern>", text)
    End Sub

    <Fact>
    Public Sub D_RemovesOneCopyOfADuplicatedCategory()
        Write("a.aiml", Cat("HELLO", "Hi"), Cat("BYE", "Bye"), Cat("HELLO", "Hi"))
        ' The mode string is passed exactly as spelled here.
        Module1.LoadFiles("Redondencie")
        Dim text = Read("a.aiml")
        ' One HELLO left: the text splits in two around it.
        Assert.Equal(2, text.Split("<pattern>HELLO</pattern>").Length)
        Assert.Contains("<pattern>BYE</pattern>", text)
    End Sub

    <Theory>
    <InlineData("quote", "'")>
    <InlineData("dash", "-")>
    Public Sub A_and_T_RemoveTheirSignFromSraiAndPattern(mode As String, sign As String)
        ' The sign becomes a space in both the pattern and the srai, so the two stay matched.
        Write("a.aiml", Cat("WHAT" & sign & "S UP <bot name=""name""/>", "<srai>WHAT" & sign & "S NEW</srai>"))
        Module1.LoadFiles(mode)
        Dim text = Read("a.aiml")
        Assert.Contains("<pattern>WHAT S UP <bot name=""name"" /></pattern>", text)
        Assert.Contains("<srai>WHAT S NEW</srai>", text)
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeParsedStopsTheRunBeforeTheDuplicateCheck()
        Write("a.aiml", Cat("HELLO", "Hi"), Cat("HELLO", "Hi"))
        ' The truncated markup makes this file unparsable.
        File.WriteAllText(Path.Combine(folder, "bad.aiml"), "<aiml><category>")
        Module1.LoadFiles("rapport")
        Dim lines = Log()
        Assert.Contains("Hey dude cannot parse :  bad.aiml", lines)
        ' a.aiml holds duplicates, yet the duplicate check must not start once a parse fails.
        Assert.DoesNotContain("Check for redondencies ...", lines)
    End Sub

    <Fact>
    Public Sub AFolderWithoutAimlFilesSaysSo()
        ' A non-aiml file is not counted; the expected message keeps its leading space.
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "HELLO")
        Module1.LoadFiles("rapport")
        Assert.Contains(" Found 0 aiml files dude ...", Log())
    End Sub
End Class
