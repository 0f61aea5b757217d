' Checks and rewrites the AIML files found in the executable's folder, driven by single-key
' commands from a console menu. Each command goes through LoadFiles, which scans the folder and
' hands every file to parse. For each .aiml document, parse loads it into the shared XmlDocument,
' records one row per category in the shared patternList table, optionally edits the categories,
' and saves the file back for the modifying commands. The report and duplicate commands then query
' patternList through checkRedondencie and checkOrphanSRAI, and duplicate removal calls parse
' again for the affected file. Messages sent through logs go both to the console and to
' DOCTOR_AIML.log.
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Threading

Module Module1

    ''' <summary>
    ''' Reused for every file; each Load replaces its content, and parse saves from this same
    ''' instance, so it always holds the file loaded last.
    ''' </summary>
    Dim xmlDoc As New XmlDocument
    ''' <summary>
    ''' These four hold the values of the category being read and are reset at the start of each
    ''' category.
    ''' </summary>
    Dim patternL As String = ""
    Dim sraiL As String = ""
    Dim templateL As String = ""
    Dim thatL As String = ""
    ''' <summary>
    ''' One row per category from the last scan, with columns file name, pattern, srai, template and
    ''' that, queried by both check functions.
    ''' </summary>
    Dim patternList As New DataTable

    ''' <summary>
    ''' FileMode.Create empties the log at start-up; Main closes it straight away so logs can reopen
    ''' the same file for appending.
    ''' </summary>
    Public fs As New FileStream("DOCTOR_AIML.log", FileMode.Create)
    ''' <summary>
    ''' Captured before any redirection, so logs can put the real console writer back after each
    ''' message.
    ''' </summary>
    Public tmp As TextWriter = Console.Out
    Public sw As New StreamWriter(fs)
    ''' <summary>
    ''' Stays 1 until checkOrphanSRAI finds a srai with no matching pattern.
    ''' </summary>
    Public noorphan = 1
    ''' <summary>
    ''' Counts the .aiml files met in the current scan; LoadFiles resets it.
    ''' </summary>
    Public i = 0
    ''' <summary>
    ''' Location is the plain path of the program's own file, so GetDirectoryName gives the folder
    ''' the tool scans.
    ''' </summary>
    Public strPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    Public rapport = 0
    ''' <summary>
    ''' Set to 0 when parse starts an .aiml file and back to 1 when that file fails; LoadFiles runs
    ''' the checks only when it is 0.
    ''' </summary>
    Public errorA = 1

    Sub Main()
        ' Closing the writer also closes fs, which releases the log file handle.
        sw.Close()
        System.Console.SetOut(tmp)
        Console.Title = "DOCTOR_AIML - 0.3 - evtenix"

        Console.ForegroundColor = ConsoleColor.Cyan
        logs("DOCTOR AIML  0.3")
        Console.ForegroundColor = ConsoleColor.Green
        Console.WriteLine("                 __                      (R) - full integrity report")
        Console.WriteLine("                | +|                     (I) - Indentation FIx")
        Console.WriteLine("             ,,,|__|                     (U) - Tranform pattern to UPERCASE")
        Console.WriteLine("             $$$ , ,                     (L) - Remove SRAI loops")
        Console.WriteLine("            $$C    >                     (Q) - it will break spacetime")
        Console.WriteLine("           $$$;  _<                      (D) - Delete duplicated entries")
        Console.WriteLine("       _______/ /_        __             (A) - REMOVE ' INTO srai+pattern")
        Console.WriteLine("      |  |__` \~/o\  _,]-]___]----->     (T) - REMOVE - INTO srai+pattern")
        Console.WriteLine("      | /  \(  )  )\/.-//")
        Console.WriteLine("     _( \  )    / \  |")
        Console.WriteLine("      //| /   ,/   \/")
        Console.WriteLine("        '/   o \")
        Console.WriteLine("        /     o \")
        Console.WriteLine("       /______/\_\")
        Console.WriteLine("       \   ||   /")
        Console.WriteLine("        \  ||  /")
        Console.WriteLine("         \ || /")
        Console.WriteLine("         / )( \ ")
        Console.WriteLine("         |/  \|")
        Console.WriteLine("         :]  [:")
        Console.WriteLine("         o|  |o")
        Console.WriteLine("        /o|  |o\                      ")
        Console.WriteLine("        `-'  `-'")

        Console.ForegroundColor = ConsoleColor.Cyan
        ' The loop ends only through Environment.Exit on "q"; ReadKey(True) keeps the key from
        ' echoing, and KeyChar is compared with lowercase letters only.
        While (1)
            Dim x = Console.ReadKey(True).KeyChar
            If x = "q" Then
                Environment.Exit(0)
            End If
            If x = "r" Then
                LoadFiles("rapport")
            End If
            If x = "i" Then
                LoadFiles("indentation")
            End If

            If x = "u" Then
                LoadFiles("ucase")
            End If

            If x = "d" Then
                LoadFiles("Redondencie")
            End If

            If x = "a" Then
                LoadFiles("quote")
            End If

            If x = "t" Then
                LoadFiles("dash")
            End If

            If x = "l" Then
                Console.Clear()
                Console.WriteLine("NOT YET IMPLEMENTED")
            End If
        End While

    End Sub

    Public Function LoadFiles(Optional FunctionType As Object = "0") As Integer
        Console.Clear()
        logs("Loading AIML files into ram... wait")
        logs("")
        ' Columns are added on the first call only, and Clear then drops the rows of any earlier
        ' run, so the table reflects just this scan.
        If patternList.Columns.Count = 0 Then
            patternList.Columns.Add("FileNa")
            patternList.Columns.Add("pattern")
            patternList.Columns.Add("srai")
            patternList.Columns.Add("template")
            patternList.Columns.Add("that")
        End If
        patternList.Clear()
        i = 0
        ' GetFiles lists the top-level folder only; non-.aiml files pass through parse untouched.
        Dim folder = New DirectoryInfo(strPath)
        Dim fileInfoList = folder.GetFiles()
        Dim fri As FileInfo
        For Each fri In fileInfoList
            ' parse returns 0 after a file fails, which stops the scan there, so later files are
            ' neither read nor rewritten.
            If parse(fri, FunctionType) = 0 Then
                Exit For
            End If
        Next

        ' Because the scan stops at the first failure, errorA is 0 here only if every .aiml file
        ' read succeeded. The report runs the duplicate check and then the orphan check, while
        ' delete runs only the duplicate check.
        If errorA = 0 And i > 0 Then
            Console.ForegroundColor = ConsoleColor.White
            logs("  ")
            logs(i & " Files loaded with a lot of succes")
            logs(" Say : AHHHHHHHHH and '33'")
            logs("  ")

            System.Threading.Thread.Sleep(2000)
            If FunctionType = "rapport" Or FunctionType = "Redondencie" Then
                checkRedondencie(FunctionType)
                System.Threading.Thread.Sleep(1000)
                If FunctionType = "rapport" Then checkOrphanSRAI()
            End If
        End If

        If i = 0 Then
            Console.ForegroundColor = ConsoleColor.White
            logs(" Found 0 aiml files dude ...")
        End If
    End Function

    ''' <summary>
    ''' From the scan, fri is a FileInfo and FileN stays "0". From checkRedondencie, FileN is a file
    ''' name resolved against strPath, and pattern, template and that describe the category to
    ''' delete. The result is 0 on failure and 1 otherwise, including skipped non-.aiml files.
    ''' </summary>
    Public Function parse(fri, Optional FunctionType = "0", Optional FileN = "0", Optional pattern = "", Optional srai = "", Optional template = "", Optional that = "")

        Dim extension As String = ""
        Dim nom As String = ""
        Dim fullname As String = ""

        If FileN = "0" Then
            extension = Path.GetExtension(fri.FullName)
            nom = fri.Name
            fullname = fri.FullName
        Else
            extension = ".aiml"
            nom = FileN
            fullname = Path.Combine(strPath, FileN)
        End If

        If extension = ".aiml" Then
            errorA = 0
            i = i + 1
            Console.WriteLine(nom)

            Try
                xmlDoc.Load(fullname)
                ' Only category elements directly under the root aiml element are selected;
                ' categories nested inside topic elements are not.
                Dim elemList = xmlDoc.DocumentElement.SelectNodes("/aiml/category")
                Dim xmlNode As XmlNode

                For Each xmlNode In elemList

                    sraiL = ""
                    thatL = ""
                    templateL = ""
                    patternL = ""

                    Try
                        ' A category without template/srai makes SelectSingleNode return Nothing,
                        ' so InnerXml throws and the catch records an empty srai.
                        sraiL = xmlNode.SelectSingleNode("template/srai").InnerXml

                        ' A srai made only of a star tag is recorded as empty, so the orphan check
                        ' skips it. Otherwise star tags become "*", e.g. "HELLO <star />" gives
                        ' "HELLO *", to compare with patterns written with wildcards.
                        If sraiL = "<star />" Or sraiL = "<star/>" Then
                            sraiL = ""
                        End If
                        sraiL = sraiL.Replace("<star/>", "*")
                        sraiL = sraiL.Replace("<star />", "*")
                    Catch ex As Exception
                        sraiL = ""
                    End Try


                    ' The empty catch lets categories without a srai pass through the quote and
                    ' dash commands.
                    Try
                        If (FunctionType = "quote") Then
                            xmlNode.SelectSingleNode("template/srai").InnerXml = xmlNode.SelectSingleNode("template/srai").InnerXml.Replace("'", " ")
                        End If
                        If (FunctionType = "dash") Then
                            xmlNode.SelectSingleNode("template/srai").InnerXml = xmlNode.SelectSingleNode("template/srai").InnerXml.Replace("-", " ")
                        End If

                    Catch
                    End Try


                    Try
                        ' Read from the category's own that child, with the same star handling as
                        ' srai.
                        thatL = xmlNode.SelectSingleNode("that").InnerXml

                        If thatL = "<star />" Or thatL = "<star/>" Then
                            thatL = ""
                        End If
                        thatL = thatL.Replace("<star/>", "*")
                        thatL = thatL.Replace("<star />", "*")
                    Catch ex As Exception
                        thatL = ""
                    End Try

                    ' There is no try here: a category without a pattern throws to the outer catch
                    ' and fails the whole file. patternL and sraiL are read before the quote, dash
                    ' and ucase edits, so the table keeps the text as it was in the file.
                    patternL = xmlNode.SelectSingleNode("pattern").InnerXml

                    If (FunctionType = "quote") Then
                        xmlNode.SelectSingleNode("pattern").InnerXml = xmlNode.SelectSingleNode("pattern").InnerXml.Replace("'", " ")
                    End If
                    If FunctionType = "dash" Then
                        xmlNode.SelectSingleNode("pattern").InnerXml = xmlNode.SelectSingleNode("pattern").InnerXml.Replace("-", " ")
                    End If

                    If FunctionType = "ucase" Then
                        ' Only text nodes are upper-cased, so tag names and attribute values
                        ' inside the pattern keep their case.
                        For Each textNode As XmlNode In xmlNode.SelectNodes("pattern//text()")
                            textNode.Value = textNode.Value.ToUpper
                        Next
                        ' Drops a period just before a tag, e.g. "HI.<bot/>" becomes "HI<bot/>".
                        xmlNode.SelectSingleNode("pattern").InnerXml = xmlNode.SelectSingleNode("pattern").InnerXml.Replace(".<", "<")
                    End If

                    ' Read after the srai edits, so the stored template already includes any quote
                    ' or dash changes.
                    templateL = xmlNode.SelectSingleNode("template").InnerXml
                    patternList.Rows.Add(nom, patternL, sraiL, templateL, thatL)


                    ' Deletes the first category whose pattern, template and that equal the given
                    ' ones, then stops looking, so one call removes at most one copy.
                    If FunctionType = "RedondencieMedication" Then
                        If patternL = pattern And templateL = template And thatL = that Then
                            xmlNode.ParentNode.RemoveChild(xmlNode)
                            Exit For
                        End If
                    End If

                Next

                ' "indentation" makes no edit of its own; the file is simply loaded and saved, and
                ' with PreserveWhitespace left false XmlDocument.Save writes indented output.
                If (FunctionType = "indentation" Or FunctionType = "quote" Or FunctionType = "dash" Or FunctionType = "RedondencieMedication" Or FunctionType = "ucase") Then
                    File.Delete(fullname)
                    xmlDoc.Save(fullname)

                    Console.ForegroundColor = ConsoleColor.Green
                    logs(nom & " > MODIFICATIONS OK")
                    Console.ForegroundColor = ConsoleColor.White
                End If

            Catch e As Exception
                ' Any failure while loading, reading a category or saving lands here, and
                ' returning 0 ends the scan in LoadFiles.
                Console.ForegroundColor = ConsoleColor.Red
                logs("Hey dude cannot parse :  " & nom)
                logs(e.Message)
                Console.ForegroundColor = ConsoleColor.White
                logs("")
                logs("The doctor cannot continue, please fix it yourself and retry")
                Console.WriteLine("press ""Q"" to go home")
                errorA = 1

                Return 0
            End Try

        End If

        Return 1

    End Function

    ''' <summary>
    ''' Rows are grouped by pattern, template and that only, with the file name left out of the key,
    ''' so copies in different files count as duplicates. The local i shadows the module counter and
    ''' only flags that some group was found.
    ''' </summary>
    Public Function checkRedondencie(Optional FunctionType = "0")
        Dim i = 0

        Console.ForegroundColor = ConsoleColor.Cyan
        logs("Check for redondencies ...")
        Console.ForegroundColor = ConsoleColor.White

        Dim IEresults =
        From row In patternList.AsEnumerable()
        Group By Group = New With {Key .pattern = row("pattern"), Key .template = row("template"), Key .that = row("that")}
        Into NameGroup = Group
        Where NameGroup.Count > 1
        Select Group.pattern, Group.that, Group.template

        For Each grp In IEresults
            Console.WriteLine("pattern = '" & grp.pattern & "' and template = '" & grp.template.Replace("'", "''") & "' and that = '" & grp.that.Replace("'", "''") & "'")
            ' DataTable filter expressions quote strings with single quotes, so each apostrophe is
            ' doubled to keep text such as "WHAT'S UP" from ending the literal.
            Dim rows As DataRow() = patternList.Select("pattern = '" & grp.pattern.Replace("'", "''") & "' and template = '" & grp.template.Replace("'", "''") & "' and that = '" & grp.that.Replace("'", "''") & "'")
            ' Only the first row of each group is logged and, in delete mode, handed to parse, so
            ' each run removes one copy per group. A pattern with three copies needs two runs to
            ' get down to one.
            For Each row As DataRow In rows.Take(1)
                logs("( File : " & row(0) & " ) :  ")
                logs("pattern:" & row.Field(Of String)("pattern"))
                logs("template:" & row.Field(Of String)("template"))
                logs("that:" & row.Field(Of String)("that"))
                logs("-----------------------")
                i = 1
                If FunctionType = "Redondencie" Then
                    parse(0, "RedondencieMedication", row(0), row.Field(Of String)("pattern"), "", row.Field(Of String)("template"), row.Field(Of String)("that"))
                End If
            Next
        Next

        ' In delete mode with duplicates found, neither message is printed.
        If i > 0 And FunctionType = "rapport" Then
            Console.ForegroundColor = ConsoleColor.Red
            logs("Wahoo there is redondancies, please fix them")

        ElseIf i = 0 Then
            logs("No redondencies, all is clean !")
        End If

    End Function

    ''' <summary>
    ''' An orphan is a category whose srai text equals no pattern anywhere in the table.
    ''' </summary>
    Public Function checkOrphanSRAI()
        noorphan = 1
        Console.ForegroundColor = ConsoleColor.Cyan
        Console.Clear()

        logs("Check for Orphans SRAI ...")
        System.Threading.Thread.Sleep(1000)

        Console.ForegroundColor = ConsoleColor.White

        ' Rows with an empty srai are skipped, including the star-only ones that parse blanked.
        Dim rows As DataRow() = patternList.Select("srai <> ''")
        For Each row As DataRow In rows
            ' The whole srai text is matched against whole pattern texts after star conversion;
            ' DataTable comparisons ignore case unless CaseSensitive is set, so "hello *" finds
            ' "HELLO *".
            Dim rows2 As DataRow() = patternList.Select("pattern = '" & row(2).ToString().Replace("'", "''") & "'")
            Dim x = 0
            ' x becomes 1 as soon as any pattern matches.
            For Each row2 As DataRow In rows2
                x = 1
            Next

            If x = 0 Then
                noorphan = 0
                ' Logs the file and the pattern of the category that holds the orphan srai, not
                ' the srai text itself.
                logs(row(0) & " > " & row(1))

            End If
        Next
        If noorphan = 0 Then
            Console.ForegroundColor = ConsoleColor.Red
            logs("Wahoo there is too much srai orphans, please fix it !")
        Else
            Console.ForegroundColor = ConsoleColor.Green
            logs("No orphans, all is clean !")
        End If
        Console.WriteLine(" ")
        Console.WriteLine("Logfile created, it is your work now... ")
        ' Waits for Enter before returning to the menu loop.
        Console.ReadLine()

    End Function

    ''' <summary>
    ''' Opens the log in append mode for each message, so the file stays closed between calls.
    ''' Console.Out points at the file for one line, then tmp is restored and the same line goes to
    ''' the screen. Console colours affect only the screen copy.
    ''' </summary>
    Public Function logs(msg As String) As Integer
        Using writer As StreamWriter = File.AppendText("DOCTOR_AIML.log")
            System.Console.SetOut(writer)
            Console.WriteLine(msg)
            System.Console.SetOut(tmp)
            Console.WriteLine(msg)
        End Using
    End Function


End Module
