''' <summary>
''' These tests build a throwaway project under the temp folder, drive adminGenerator against it,
''' and read back what it writes into Web/admin. The project holds an empty Web tree with a sub
''' folder, plus an admin files folder containing login.php and css/style01.css. xUnit constructs
''' the class once per fact, so every test gets a fresh folder, and Dispose deletes the whole tree
''' afterwards. writePage lays out source pages, and readAdmin reads the generated output. Tests of
''' GenerateManage and writeRedirectIndex call GenerateAdminEssentials first, in the same order
''' Program uses.
''' </summary>
Public Class AdminGeneratorTests
    Implements IDisposable

    Dim projectPath As String
    Dim adminFilesPath As String
    Dim generator As adminGenerator

    ''' <summary>
    ''' Lays out a project with an empty published site and an admin files folder
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' The trailing slash is required because every path below is built by plain concatenation,
        ' as the generator's callers also do. The GUID in N format is 32 hex digits, so separate
        ' runs never share a folder.
        projectPath = IO.Path.Combine(IO.Path.GetTempPath(), "lmadmin-" & Guid.NewGuid().ToString("N")) & "/"
        adminFilesPath = projectPath & "adminfiles/"
        ' Creating Web/sub also creates Web; the sub folder is needed by the subfolder naming
        ' test.
        IO.Directory.CreateDirectory(projectPath & "Web/sub")
        IO.Directory.CreateDirectory(adminFilesPath & "css")
        IO.File.WriteAllText(adminFilesPath & "login.php", "<?php ?>")
        IO.File.WriteAllText(adminFilesPath & "css/style01.css", "body {}")
        ' The password holds a backslash, a double quote and a dollar sign, which are the three
        ' characters a PHP double-quoted string treats specially.
        generator = New adminGenerator(projectPath, adminFilesPath, "admin", "pa\ss""word$1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes everything the generator wrote under Web/admin.
        IO.Directory.Delete(projectPath, True)
    End Sub

    ''' <summary>
    ''' Writes a page of the published site, in the layout the site creator program writes
    ''' </summary>
    ''' <param name="name">File name, relative to Web</param>
    ''' <param name="body">Lines between the body tags</param>
    ''' <remarks></remarks>
    Private Sub writePage(ByVal name As String, ByVal body As String)
        ' The page uses a non-ASCII title to exercise entity encoding, and a head script at
        ' ./head.js so tests can see relative paths moved up one level.
        IO.File.WriteAllText(projectPath & "Web/" & name, "<html>" & vbCrLf & "<head>" & vbCrLf _
            & "<title>Café</title>" & vbCrLf & "<script type=""text/javascript"" src=""./head.js""></script>" & vbCrLf _
            & "</head>" & vbCrLf & "<body bgcolor=""#FFFFFF"">" & vbCrLf & body & vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
    End Sub

    Private Function readAdmin(ByVal name As String) As String
        Return IO.File.ReadAllText(projectPath & "Web/admin/" & name)
    End Function

    <Fact>
    Public Sub GenerateAdminEssentialsCopiesAdminFilesAndWritesEscapedPassword()
        generator.GenerateAdminEssentials()

        Assert.Equal("<?php ?>", readAdmin("login.php"))
        Assert.Equal("body {}", readAdmin("css/style01.css"))
        Assert.Contains("$manageUsername = ""admin"";", readAdmin("password.php"))
        ' Each special character gets a backslash: pa\ss"word$1 becomes pa\\ss\"word\$1.
        Assert.Contains("$managePassword = ""pa\\ss\""word\$1"";", readAdmin("password.php"))
    End Sub

    <Fact>
    Public Sub GenerateAdminEssentialsLeavesUnchangedFilesAlone()
        Dim copied As String = projectPath & "Web/admin/login.php"
        Dim stamp As New Date(2026, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        IO.File.SetLastWriteTimeUtc(adminFilesPath & "login.php", stamp)
        IO.Directory.CreateDirectory(projectPath & "Web/admin")
        IO.File.WriteAllText(copied, "<?php !>")

        ' With equal timestamps, the edited copy is not older than its source, so it is kept.
        IO.File.SetLastWriteTimeUtc(copied, stamp)
        generator.GenerateAdminEssentials()
        Assert.Equal("<?php !>", readAdmin("login.php"))

        ' Once the copy is a day older than the source, the source is copied over it again.
        IO.File.SetLastWriteTimeUtc(copied, stamp.AddDays(-1))
        generator.GenerateAdminEssentials()
        Assert.Equal("<?php ?>", readAdmin("login.php"))
    End Sub

    <Fact>
    Public Sub GenerateAdminEssentialsThrowsWithoutAdminFiles()
        Dim missing As New adminGenerator(projectPath, projectPath & "nothing/", "admin", "secret")

        Dim thrown As Exception = Assert.Throws(Of Exception)(Sub() missing.GenerateAdminEssentials())
        ' The message repeats the source path exactly as passed, trailing slash included.
        Assert.Equal("XCopyBranch: Source folder (" & projectPath & "nothing/) does not exist", thrown.Message)
    End Sub

    <Fact>
    Public Sub GeneratePHPAdminPageWritesXMLEditPageAndScript()
        ' The body mixes an editable div, a form posting to mail.php and a relative link, so one
        ' page checks extraction, form removal and link rewriting.
        writePage("index.html", "<script type=""text/javascript"" src=""./index.js""></script>" & vbCrLf _
            & "<div id='Text1' style=""left:10px;"">" & vbCrLf & "<p>Voilà</p>" & vbCrLf & "</div>" & vbCrLf _
            & "<form action=""./mail.php"">" & vbCrLf & "<input name=""mail"" />" & vbCrLf & "</form>" & vbCrLf _
            & "<a href=""./contact.html"">Contact</a>")
        IO.File.WriteAllText(projectPath & "Web/index.js", "var img = ""./images/a.png"";" & vbCrLf)

        Assert.True(generator.GeneratePHPAdminPage("index.html"))

        Dim xml As New Xml.XmlDocument()
        xml.LoadXml(readAdmin("index.xml"))
        ' Café is stored as Caf&eacute; in the element whose id is LMTextTitle, and à in Text1
        ' becomes &agrave;.
        Assert.Equal("Caf&eacute;", xml.SelectSingleNode("/page/element[id='LMTextTitle']/value").InnerText)
        Assert.Equal("<p>Voil&agrave;</p>", xml.SelectSingleNode("/page/element[id='Text1']/value").InnerText)

        Dim page As String = readAdmin("index.php")
        ' Every generated page starts with the login guard.
        Assert.StartsWith("<?php if(file_exists(""./functions.php"")){include(""./functions.php"");} if(!checkLoggedIn()){redirectToLogin();} ?>", page)
        Assert.Contains("$manager->loadCurrentXML(""./index.xml"");", page)
        Assert.Contains("<script type=""text/javascript"" src=""../head.js""></script>", page)
        Assert.Contains("<script type=""text/javascript"" src=""./index.js""></script>", page)
        Assert.Contains("<a href=""../contact.html"">Contact</a>", page)
        Assert.DoesNotContain("mail.php", page)

        ' This cuts out just the edit form, so the asserts below cannot match the same text
        ' elsewhere in the page.
        Dim form As String = page.Substring(page.IndexOf("<form id=""FormUpdateXMLHTML"" method=""post"" action=""./updatePage.php"">"))
        form = form.Substring(0, form.IndexOf("</form>"))
        ' The hidden field points one level up at the published page that the update rewrites.
        Assert.Contains("<input id=""HiddenHTMLPage"" name=""HiddenHTMLPage"" type=""hidden"" value=""../index.html"" />", form)
        Assert.Contains("<input id=""LMTextTitle"" name=""LMTextTitle"" type=""text"" value=""<?php $manager->writeXMLValue(""LMTextTitle""); ?>""", form)
        ' The div keeps its id but its content becomes a textarea named with a TA prefix and
        ' filled from the XML.
        Assert.Contains("<div id='Text1'><textarea id='TAText1' name='TAText1'> " & vbCrLf & "<?php $manager->writeXMLValue(""Text1""); ?>", form)

        ' The page's own script is copied beside the admin page with ./ rewritten to ../.
        Assert.Equal("var img = ""../images/a.png"";" & vbCrLf, readAdmin("index.js"))

        ' This page has no head and closes the body on a content line, yet its content still
        ' reaches the admin page.
        IO.File.WriteAllText(projectPath & "Web/short.html", "<title>Short</title>" & vbCrLf & "<body bgcolor=""#FFF"">" & vbCrLf _
            & "<p>Text</p>" & vbCrLf & "<p>End</p></body>" & vbCrLf & "</html>" & vbCrLf)
        Assert.True(generator.GeneratePHPAdminPage("short.html"))
        Assert.Contains("<p>Text</p>", readAdmin("short.php"))
    End Sub

    <Fact>
    Public Sub GeneratePHPAdminPageNamesSubfolderPagesAndSendsLinksBack()
        writePage("sub/page.html", "<a href=""./other.html"">Other</a>")

        ' Given a backslash-separated name, the output name flattens it: sub\page becomes
        ' sub_page. Relative links get ../sub\ in front.
        generator.GeneratePHPAdminPage("sub\page.html")

        Assert.True(IO.File.Exists(projectPath & "Web/admin/sub_page.xml"))
        Assert.Contains("<a href=""../sub\other.html"">Other</a>", readAdmin("sub_page.php"))
    End Sub

    <Fact>
    Public Sub GeneratePHPAdminPageSkipsSpecialAndBodilessPages()
        ' These four names return True but produce no output, as does a page with no body.
        For Each name As String In New String() {"lmpasswdlg.html", "lmpasswerror.html", "lmpasswpopfail.html", "bksound.html"}
            writePage(name, "<div id='Text1'>" & vbCrLf & "text" & vbCrLf & "</div>")
            Assert.True(generator.GeneratePHPAdminPage(name))
        Next
        IO.File.WriteAllText(projectPath & "Web/nobody.html", "<html>" & vbCrLf & "<title>None</title>" & vbCrLf & "</html>" & vbCrLf)
        Assert.True(generator.GeneratePHPAdminPage("nobody.html"))

        Assert.Empty(IO.Directory.GetFiles(projectPath & "Web/admin"))
    End Sub

    <Fact>
    Public Sub GenerateManageLinksEachPageBehindTheLogin()
        writePage("index.html", "")
        writePage("contact.html", "")
        generator.GenerateAdminEssentials()

        ' File names index.html and contact.html map to index.php and contact.php links.
        Assert.True(generator.GenerateManage(New IO.DirectoryInfo(projectPath & "Web").GetFiles("*.html")))

        Dim manage As String = readAdmin("manage.php")
        Assert.StartsWith("<?php if(file_exists(""./functions.php"")){include(""./functions.php"");} if(!checkLoggedIn()){redirectToLogin();} ?>", manage)
        Assert.Contains("<a href='index.php'", manage)
        Assert.Contains("<a href='contact.php'", manage)
    End Sub

    <Fact>
    Public Sub GenerateManageLeavesOutSpecialAndFramedPages()
        writePage("index.html", "")
        ' A page containing a frameset is left off the manage page, as is bksound.
        writePage("frames.html", "<FRAMESET><FRAME SRC=""index.html""></FRAMESET>")
        writePage("bksound.html", "")
        generator.GenerateAdminEssentials()

        generator.GenerateManage(New IO.DirectoryInfo(projectPath & "Web").GetFiles("*.html"))

        Dim manage As String = readAdmin("manage.php")
        Assert.Contains("<a href='index.php'", manage)
        Assert.DoesNotContain("frames.php", manage)
        Assert.DoesNotContain("bksound.php", manage)
    End Sub

    <Fact>
    Public Sub WriteRedirectIndexSendsToLogin()
        generator.GenerateAdminEssentials()

        generator.writeRedirectIndex()

        Assert.Contains("<meta http-equiv=""refresh"" content=""0;url=login.php"">", readAdmin("index.html"))
    End Sub

    <Fact>
    Public Sub CountMatchesCountsWithoutOverlap()
        ' Matches at 0 and 2 consume four characters, leaving one a, so the count is "2", returned
        ' as a string.
        Assert.Equal("2", generator.countMatches("aaaaa", "aa"))
        ' Empty input yields "0".
        Assert.Equal("0", generator.countMatches("", "<div"))
    End Sub

End Class
