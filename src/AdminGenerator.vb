''' <summary>
''' Turns a site's exported HTML pages, found under ProjectPath plus "Web\", into a
''' password-protected PHP editing interface in that folder's "admin" subfolder.
''' GeneratePHPAdminPage reads one page and writes three files: an XML data file holding the title
''' and the content of each "Text" div, a PHP page that shows those values in TinyMCE textareas
''' inside a form posting to updatePage.php, and a copy of the page's own script. GenerateManage
''' writes manage.php with a link to each page's PHP file, writeRedirectIndex writes an index.html
''' that forwards to login.php, and GenerateAdminEssentials copies the admin template folder and
''' writes password.php. All output paths are built from processPath, and every generated PHP page
''' starts with the shared sessionCheck snippet. Only GeneratePHPAdminPage and XCopyBranch create
''' the admin folder, so writeRedirectIndex and GenerateManage need one of them (or
''' GenerateAdminEssentials) to run first, or their StreamWriter or FileOpen fails on the missing
''' folder.
''' </summary>
Public Class adminGenerator

    ''' <summary>
    ''' Site folder holding the HTML pages. Every page is read, and every admin file is written,
    ''' relative to this path, with output going to its "admin\" subfolder.
    ''' </summary>
    Dim processPath As String
    ''' <summary>
    ''' Folder of admin template files that GenerateAdminEssentials copies, with its subfolders,
    ''' into the admin output folder.
    ''' </summary>
    Dim adminPath As String

    ''' <summary>
    ''' PHP prefix placed at the top of manage.php and of each generated page. It includes
    ''' functions.php when that file exists and calls redirectToLogin whenever checkLoggedIn returns
    ''' false.
    ''' </summary>
    Dim sessionCheck As String

    ''' <summary>
    ''' Login credentials held as given until generatePasswordPHP writes them into password.php.
    ''' </summary>
    Dim username As String
    Dim password As String

    ''' <summary>
    ''' Initializes the admin generator
    ''' </summary>
    ''' <param name="ProjectPath">Path to project folder</param>
    ''' <param name="AdminFilesPath">Path to folder containing the admin files</param>
    ''' <param name="loginUsername">Username to access admin interface</param>
    ''' <param name="loginPassword">Password of the admin interface</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ProjectPath As String, ByVal AdminFilesPath As String, ByVal loginUsername As String, ByVal loginPassword As String)
        ' Plain concatenation, so ProjectPath must end with a separator: "C:\site\" gives
        ' "C:\site\Web\", while "C:\site" would give "C:\siteWeb\".
        Me.processPath = ProjectPath & "Web\"
        Me.adminPath = AdminFilesPath
        Me.sessionCheck = "<?php if(file_exists(""./functions.php"")){include(""./functions.php"");} if(!checkLoggedIn()){redirectToLogin();} ?>"
        Me.username = loginUsername
        Me.password = loginPassword
    End Sub

    ''' <summary>
    ''' Generates PHP file with global variables containing the
    ''' username and password to access the admin interface
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub generatePasswordPHP()
        Dim processedFile As String
        Dim fullFilePath As String

        ' Writes the credentials as PHP globals. Each value is escaped first, so a quote,
        ' backslash or dollar sign in a password can't end the PHP string early or trigger
        ' variable interpolation.
        processedFile = "<?php" &
                vbCrLf & "global $manageUsername;" &
                vbCrLf & "global $managePassword;" &
                vbCrLf &
                vbCrLf & "$manageUsername = """ & escapePHPString(Me.username) & """;" &
                vbCrLf & "$managePassword = """ & escapePHPString(Me.password) & """;" &
                vbCrLf & "?>"

        ' StreamWriter does not create folders, so the admin folder must already exist.
        ' GenerateAdminEssentials ensures this by calling XCopyBranch before this method.
        fullFilePath = Me.processPath & "admin\password.php"

        ' False means any existing password.php is overwritten, not appended to.
        Dim writer As New System.IO.StreamWriter(fullFilePath, False, System.Text.Encoding.UTF8)
        writer.Write(processedFile)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Escapes a value for use inside a double-quoted PHP string
    ''' </summary>
    ''' <param name="value">Value to escape</param>
    ''' <returns>Escaped value</returns>
    ''' <remarks></remarks>
    Private Function escapePHPString(ByVal value As String) As String
        ' A Nothing credential becomes an empty PHP string instead of failing on Replace.
        If value Is Nothing Then Return ""
        ' Backslashes must be doubled first. Otherwise the backslashes added before quotes would
        ' be doubled too: a"b correctly becomes a\"b, but in the reverse order it would become
        ' a\\"b, which closes the PHP string. Dollar signs are escaped so "$x" stays literal text.
        Return value.Replace("\", "\\").Replace("""", "\""").Replace("$", "\$")
    End Function

    ''' <summary>
    ''' Gets all the files in a folder by extensions
    ''' </summary>
    ''' <param name="strPath">Folder path to use</param>
    ''' <param name="colExtensions">Array of file extensions to use</param>
    ''' <returns>Array of File information objects found</returns>
    ''' <remarks></remarks>
    Private Function GetFilesByExtensions(ByVal strPath As String, ByVal colExtensions() As String) As System.IO.FileInfo()
        ' Matches from every pattern go into one VB Collection, which is then copied into an
        ' array.
        Dim colFiles As New Collection
        Dim strExtension As String
        Dim fi As System.IO.FileInfo

        ' Each entry is a search pattern such as "*.htm", applied to the top folder only. A file
        ' that matches two patterns is added twice.
        For Each strExtension In colExtensions
            For Each fi In New System.IO.DirectoryInfo(strPath).GetFiles(strExtension)
                colFiles.Add(fi)
            Next
        Next

        ' The array is sized from the count. With no matches the upper bound is -1, which gives an
        ' empty array instead of an error.
        Dim colSortedFiles(colFiles.Count - 1) As System.IO.FileInfo
        Dim i As Integer = 0
        For Each fi In colFiles
            colSortedFiles(i) = fi
            i += 1
        Next
        Return colSortedFiles
    End Function

    ''' <summary>
    ''' Copys a directory and it's contents
    ''' </summary>
    ''' <param name="dirsrc">Location of the directory to copy</param>
    ''' <param name="dirdest">Location to place the copied directory</param>
    ''' <remarks></remarks>
    Private Sub CopyDirectory(ByVal dirsrc As String, ByVal dirdest As String)
        ' Any failing copy or directory call is skipped and the loop carries on, so a partial copy
        ' raises no error to the caller.
        On Error Resume Next
        Dim di As New IO.DirectoryInfo(dirsrc)
        Dim fi As IO.FileInfo
        Dim d As IO.DirectoryInfo
        ' File and folder names are appended directly, so both dirsrc and dirdest must end with a
        ' backslash; the recursive call below keeps that rule.
        For Each fi In di.GetFiles("*.*") ' copy all files from current dir
            FileCopy((dirsrc & fi.Name), (dirdest & fi.Name))
        Next
        For Each d In di.GetDirectories("*.*") ' resursively call the sub for all folders in current folder
            ' The destination subfolder is created before the recursion so the file copies inside
            ' it have a target folder.
            System.IO.Directory.CreateDirectory((dirdest & d.Name))
            CopyDirectory((dirsrc & d.Name & "\"), (dirdest & d.Name & "\"))
        Next
    End Sub

    ''' <summary>
    ''' Writes an index.html file containing a meta refresh tag that directs the user
    ''' to the login page
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub writeRedirectIndex()
        Dim processedFile As String
        Dim fullFilePath As String

        ' A zero-second meta refresh sends the browser straight to login.php in the same admin
        ' folder.
        processedFile = "<html>" _
           & vbCrLf & "<meta http-equiv=""refresh"" content=""0;url=login.php"">" _
           & vbCrLf & "</html>"

        ' Like password.php, this needs the admin folder to exist already.
        fullFilePath = Me.processPath & "admin\index.html"

        Dim writer As New System.IO.StreamWriter(fullFilePath, False, System.Text.Encoding.UTF8)
        writer.Write(processedFile)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Generates the manage page
    ''' </summary>
    ''' <param name="Files">List of files</param>
    ''' <returns>Boolean indicating success</returns>
    ''' <remarks></remarks>
    Public Function GenerateManage(ByVal Files() As IO.FileInfo) As Boolean
        Dim i As Integer

        Dim PageLinks As String
        Dim PageHead As String
        Dim PageBottom As String

        PageLinks = ""
        PageHead = ""
        PageBottom = ""

        ' sessionCheck comes first so the login check runs before any HTML is sent.
        PageHead &= Me.sessionCheck & vbCrLf

        PageHead = PageHead & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf
        PageHead += "<html xmlns=""http://www.w3.org/1999/xhtml"" >" & vbCrLf
        PageHead += "<head>" & vbCrLf
        PageHead += "<title>Manage</title>" & vbCrLf
        PageHead += "<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"">" & vbCrLf & "<meta http-equiv=""imagetoolbar"" content=""no"">" & vbCrLf & "<meta http-equiv=""imagetoolbar"" content=""false"">" & vbCrLf & vbCrLf
        PageHead += "<script type=""text/javascript"" src=""sitecreator.js""></script><noscript><br /></noscript>" & vbCrLf & "<LINK rel=""stylesheet"" type=""text/css"" href=""css/style01.css"">" & vbCrLf & "</head>" & vbCrLf & vbCrLf
        PageHead += "<body class='bodySC'>" & vbCrLf & "    " & vbTab & "<div id=""Container"">" & vbCrLf & vbCrLf & "         <!-- CADRE GESTION -->" & vbCrLf & "        <div id=""ContentTop""></div>" & vbCrLf & "        <div id=""Content"">" & vbCrLf

        PageHead += "        " & vbTab & "     <div id=""TitleBar"" class=""Gestion"">" & vbCrLf & "                    <div align=right style=""padding-right:150px;padding-top:20px;"">" & vbCrLf & "                        <a style=""color:white; font-family:Arial; font-size:10px;"" href=""logout.php"">D&eacute;connexion</a>" & vbCrLf

        PageHead += "                    </div>" & vbCrLf & "                 </div>" & vbCrLf & "                 <!-- Cadre Blanc -->" & vbCrLf & "                 <div id=""Box960"">" & vbCrLf & "                 " & vbTab & "<h1 style=""color:#000000;"">Liste des pages</h1>" & vbCrLf & "                 " & vbTab & "<h2>Editez les pages de votre site Internet </h2>" & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & "<!-- Liste des pages -->" & vbCrLf & "                    <div style=""width:960px;float:left;padding-top:20px;padding-bottom:20px;padding-left:30px; ""> " & vbCrLf

        ' Files is expected to list the site's pages. Each one that is kept becomes one link, in
        ' array order.
        For i = 0 To Files.Length - 1
            ' These are the same four helper pages that GeneratePHPAdminPage skips, so the list
            ' only links to pages that get a PHP editor.
            If Files(i).Name <> "lmpasswdlg.html" And Files(i).Name <> "lmpasswerror.html" _
                 And Files(i).Name <> "lmpasswpopfail.html" And Files(i).Name <> "bksound.html" Then
                Dim str As String
                Dim pos As Integer
                ' InStr is 1-based, so subtracting one gives the length of the base name:
                ' "about.html" gives InStr 6, pos 5, and str "about". A name without ".htm" gives
                ' pos -1, and Substring then throws.
                pos = InStr(Files(i).Name, ".htm") - 1
                str = Files(i).Name.Substring(0, pos)
                ' Frame pages get no link. The check looks the file up by its bare name under
                ' processPath, so a file that isn't at that root counts as not framed.
                If checkIfFramedPage(Files(i).Name) = False Then
                    ' The link target str.php matches the PHP file that GeneratePHPAdminPage
                    ' writes for a page at the site root, such as about.php for about.html.
                    PageLinks &= "                             <a href='" & str & ".php' style=""color:#777777; font-family:Arial; font-size:20px;"">" & str & "</a><br />" & vbCrLf
                End If
            End If
        Next

        'suite footer
        PageBottom &= "                    </div>" & vbCrLf & vbCrLf & "                 <div id=""Box960Bottom""></div>" & vbCrLf & "                 <div id=""BoxBlack"" style=""padding-left:10px; padding-top:10px;"">" & vbCrLf & vbCrLf & "                    <table>" & vbCrLf & "                    <tr>" & vbCrLf & "                    <td style=""width:700px;"">" & vbCrLf & "                    </td>" & vbCrLf
        ' Closes the table, boxes and containers opened in PageHead, so head, links and bottom
        ' together form one page.
        PageBottom &= "                   </table>" & vbCrLf & "                 </div>" & vbCrLf & vbCrLf & "            </div>" & vbCrLf & "        <div id=""ContentBottom""></div>" & vbCrLf & "   </div>" & vbCrLf & "</body> " & vbCrLf & vbCrLf & "</html> " & vbCrLf

        ' OpenMode.Output truncates any existing manage.php. LockWrite stops other processes from
        ' writing to it while it is open.
        Dim fileWriteMode As OpenMode = OpenMode.Output
        Dim fileFullPath As String = Me.processPath & "admin\manage.php"
        Dim fileNumber As Integer = FreeFile()

        FileOpen(fileNumber, fileFullPath, fileWriteMode, _
                OpenAccess.Write, OpenShare.LockWrite)

        ' Print writes the text as is, without adding a trailing line break.
        Print(fileNumber, PageHead & PageLinks & PageBottom)

        FileClose(fileNumber)

        ' Always returns True. Failures show up as exceptions from the file calls instead of a
        ' False result.
        Return True
    End Function

    ''' <summary>
    ''' Gets the id from a div tag 
    ''' </summary>
    ''' <param name="divTag">Div tag to get the id from</param>
    ''' <returns>Id of the div</returns>
    ''' <remarks></remarks>
    Private Function getIdFromDivTag(ByVal divTag As String) As String
        ' Only the search uses the lower-cased copy, so the id keeps its original case.
        ' Lower-casing leaves these ASCII characters at the same positions, so the indices still
        ' line up with divTag.
        divTag = divTag.TrimStart
        Dim pos As Integer = 0
        pos = InStr(divTag.ToLower, "<div id='")
        If pos Then
            ' InStr gives a 1-based position p, and the 9-character prefix ends at zero-based p+8.
            ' For "<div id='Text1' ...", p is 1, Substring(9) gives "Text1' ...", the quote is at
            ' 6, and the result is "Text1". If the closing quote is missing, InStr returns 0 and
            ' Substring(0, -1) throws.
            pos += 8
            divTag = divTag.Substring(pos)
            pos = InStr(divTag, "'")
            divTag = divTag.Substring(0, pos - 1)
            Return divTag
        Else
            ' An empty string means no single-quoted id attribute was found at the start of the
            ' tag.
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Gets the background color from a body tag
    ''' </summary>
    ''' <param name="bodyTag">Body tag to get the color from</param>
    ''' <returns>Color of the body tag</returns>
    ''' <remarks></remarks>
    Private Function getColorFromBodyTag(ByVal bodyTag As String) As String
        Dim pos As Integer = 0
        ' The search is case-sensitive. The 1-based position plus 7 points just past "=": for
        ' <body bgcolor="#FFFFFF" text=...>, InStr returns 7 and Substring(14) starts at the
        ' opening quote.
        pos = InStr(bodyTag, "bgcolor=")
        If pos Then
            ' Leading quotes and "#" are trimmed, then the text is cut at the next quote, space or
            ' ">", so "#FFFFFF" text... gives FFFFFF. Unquoted values are handled the same way.
            bodyTag = bodyTag.Substring(pos + 7).TrimStart(""""c, "#"c)
            bodyTag = bodyTag.Split(""""c, " "c, ">"c)(0)
            Return bodyTag
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Counts the number of matches for the substring in the string
    ''' </summary>
    ''' <param name="str">String in which to do the matches</param>
    ''' <param name="substr">Substring those matches you want to find</param>
    ''' <returns>String, indicating the number of matches found</returns>
    ''' <remarks></remarks>
    Public Function countMatches(ByVal str As String, ByVal substr As String) As String
        Dim matches As Integer = 0
        Dim pos As Integer = 0

        ' An empty string or an empty substring gives 0. This also keeps an empty substr from
        ' matching forever.
        If str = "" Or substr = "" Then Return 0

        ' Counts matches that don't overlap. After each hit the rest of the string starts just
        ' past it, so "aaaa" with "aa" gives 2, not 3.
        pos = str.IndexOf(substr)
        While pos <> -1
            matches += 1
            pos += substr.Length
            str = str.Substring(pos)
            pos = str.IndexOf(substr)
        End While

        Return matches
    End Function

    ''' <summary>
    ''' Changes special characters to html
    ''' </summary>
    ''' <param name="code">String to replace</param>
    ''' <returns>code as String, with special characters changed to html</returns>
    ''' <remarks></remarks>
    Private Function HTMLSpecialChars(ByVal code As String)
        ' Only the listed upper- and lower-case French accented letters become named HTML
        ' entities. Every other character, including "&" itself, passes through unchanged.
        code = code.Replace("Ç", "&Ccedil;")
        code = code.Replace("È", "&Egrave;")
        code = code.Replace("É", "&Eacute;")
        code = code.Replace("Ê", "&Ecirc;")
        code = code.Replace("Ë", "&Euml;")
        code = code.Replace("Ï", "&Iuml;")
        code = code.Replace("Ò", "&Ograve;")
        code = code.Replace("Ù", "&Ugrave;")
        code = code.Replace("À", "&Agrave;")
        code = code.Replace("ç", "&ccedil;")
        code = code.Replace("è", "&egrave;")
        code = code.Replace("é", "&eacute;")
        code = code.Replace("ê", "&ecirc;")
        code = code.Replace("ë", "&euml;")
        code = code.Replace("ï", "&iuml;")
        code = code.Replace("ò", "&ograve;")
        code = code.Replace("ù", "&ugrave;")
        code = code.Replace("à", "&agrave;")
        Return code
    End Function

    ''' <summary>
    ''' Counts all div tags
    ''' </summary>
    ''' <param name="divCount">Number of times the counts number is to increase</param>
    ''' <param name="tempStr">Div tag to count</param>
    ''' <remarks></remarks>
    Private Sub countDiv(ByRef divCount, ByVal tempStr)
        ' Adds the number of "<div" openings and subtracts the number of "</div>" closings on the
        ' line, without regard to case. A net-zero line such as "<div></div>" leaves divCount
        ' unchanged.
        If InStr(tempStr.ToLower, "<div") Or InStr(tempStr.ToLower, "</div>") Then
            divCount += countMatches(tempStr.ToLower, "<div")
            divCount -= countMatches(tempStr.ToLower, "</div>")
        End If
    End Sub

    ''' <summary>
    ''' Generates a completed page in the admin interface
    ''' </summary>
    ''' <param name="fileName">Filename of the page to convert into the admin interface</param>
    ''' <returns>Boolean indicating success</returns>
    ''' <remarks></remarks>
    Public Function GeneratePHPAdminPage(ByVal fileName As String)
        Dim title As String
        Dim BodyEnd As String
        Dim htmlPage As String
        Dim form As String

        ' Creates the admin output folder, so this method can run before the other writers.
        If Not IO.Directory.Exists(Me.processPath & "admin\") Then System.IO.Directory.CreateDirectory(Me.processPath & "admin\")

        'filters out errors
        If fileName.EndsWith("lmpasswdlg.html") Or fileName.EndsWith("lmpasswerror.html") _
             Or fileName.EndsWith("lmpasswpopfail.html") Or fileName.EndsWith("bksound.html") Then
            Return True
        End If

        title = ""

        Dim LiteFullFileName As String
        ' Removes only the extension and keeps any folders: "sub/page.html" gives "sub/page". A
        ' name with no "." makes LastIndexOf return -1, and Substring then throws.
        LiteFullFileName = fileName.Substring(0, fileName.LastIndexOf("."))

        Dim LiteFileName As String
        ' Both separator kinds are flattened, so "sub/page" becomes "sub_page" and every output
        ' file lands directly in the admin folder.
        LiteFileName = LiteFullFileName.Replace("/", "_")
        LiteFileName = LiteFileName.Replace("\", "_")

        Dim onlyFilePath As String
        onlyFilePath = ""
        ' Keeps the folder part with its trailing separator: "sub/page" gives "sub/". The
        ' backslash check runs second, so when both separators are present, the last backslash
        ' decides.
        If LiteFullFileName.LastIndexOf("/") <> -1 Then
            onlyFilePath = LiteFullFileName.Substring(0, LiteFullFileName.LastIndexOf("/") + 1)
        End If
        If LiteFullFileName.LastIndexOf("\") <> -1 Then
            onlyFilePath = LiteFullFileName.Substring(0, LiteFullFileName.LastIndexOf("\") + 1)
        End If

        Dim div_count As Integer = 0
        BodyEnd = ""
        form = ""

        'initialisation xml file
        Dim xml As String

        ' Starts the page's XML data file. An <element> is added for the title and for each Text
        ' div, and "</page>" closes it after the body scan.
        xml = "<page>" & vbCrLf _
           & vbTab & "<data>" & vbCrLf _
           & vbTab & vbTab & "<metatag />" & vbCrLf _
           & vbTab & vbTab & "<comment />" & vbCrLf _
           & vbTab & "</data>" & vbCrLf

        Dim tempStr As String
        Dim BodyContent As String
        Dim IntroScripts As String

        'initialisation internal variables
        BodyContent = ""
        IntroScripts = ""

        ' fileName is relative to the Web folder, matching the ../ paths built from it in the
        ' generated page.
        Dim fileReader As New System.IO.StreamReader(processPath & fileName, System.Text.Encoding.UTF8)
        tempStr = ""

        'recupère le titre de la page
        While Not tempStr.StartsWith("<body") And fileReader.EndOfStream = False
            tempStr = fileReader.ReadLine()
            If tempStr.StartsWith("<title>") Then
                tempStr = tempStr.Replace("<title>", "")
                tempStr = tempStr.Replace("</title>", "")
                title = tempStr

                ' Records the title under the fixed id LMTextTitle. The generated page reads that
                ' id back for its <title> and for the title input field.
                xml &= vbTab & "<element>" & vbCrLf _
                   & vbTab & vbTab & "<id>LMTextTitle</id>" & vbCrLf _
                   & vbTab & vbTab & "<type>text</type>" & vbCrLf _
                   & vbTab & vbTab & "<value><![CDATA[" & title & "]]></value>" & vbCrLf _
                   & vbTab & "</element>" & vbCrLf
            ElseIf tempStr.StartsWith("<script") Then
                ' Head scripts move one folder down into admin, so "./x.js" becomes "../x.js".
                ' Unlike body links, the page's subfolder is not added here.
                tempStr = tempStr.Replace("""./", """../")
                IntroScripts &= tempStr & vbCrLf
            End If
        End While


        'si aucun body, plante la fonction
        If fileReader.EndOfStream = True Then
            fileReader.Close()
            Return True
        Else
            Me.getColorFromBodyTag(tempStr)

            ' Reads the first body line. The loop handles it even if it already contains "</body".
            tempStr = fileReader.ReadLine()

            countDiv(div_count, tempStr)

            'si ce n'est pas un div sur plusieurs lignes
            Do
                ' A line that starts with "<div id='Text" after indentation is treated as an
                ' editable region of exactly three lines: the opening div, one content line and a
                ' closing line. Only that middle line is captured, and the closing line is read
                ' and replaced.
                If tempStr.TrimStart.StartsWith("<div id='Text") Then

                    ' Copies the leading spaces, stopping at the first other character (a tab
                    ' stops it too), so the generated markup keeps the original indentation.
                    Dim SpaceStr As String = ""
                    For i As Integer = 0 To tempStr.Length - 1
                        If tempStr(i) = " " Then
                            SpaceStr += " "
                        Else
                            Exit For
                        End If
                    Next
                    Dim idTag As String = getIdFromDivTag(tempStr)

                    tempStr = fileReader.ReadLine()
                    countDiv(div_count, tempStr)

                    ' The content line is stored in CDATA under the div's id. For "<div id='Text3'
                    ' ...>" followed by "<p>Hi</p>", the element gets id Text3 and the value
                    ' "<p>Hi</p>" with its indentation.
                    xml &= vbTab & "<element>" & vbCrLf _
                       & vbTab & vbTab & "<id>" & idTag & "</id>" & vbCrLf _
                       & vbTab & vbTab & "<type>text</type>" & vbCrLf _
                       & vbTab & vbTab & "<value><![CDATA[" & tempStr & "]]></value>" & vbCrLf _
                       & vbTab & "</element>" & vbCrLf

                    'generation manage page php
                    BodyContent &= SpaceStr & "<div id='" & idTag & "'><textarea id='TA" & idTag & "' name='TA" & idTag & "'> " & vbCrLf
                    BodyContent &= SpaceStr & "<?php $manager->writeXMLValue(""" & idTag & """); ?>" & vbCrLf
                    BodyContent &= SpaceStr & "</textarea></div>" & vbCrLf

                    ' This is the original closing line of the div. It is dropped, because the
                    ' generated markup above supplies its own closing tags.
                    tempStr = fileReader.ReadLine()
                    countDiv(div_count, tempStr)

                ElseIf tempStr.StartsWith("<form") Then
                    ' A form block is collected line by line into form instead of BodyContent,
                    ' through the first line that starts with "</form".
                    form &= tempStr & vbCrLf

                    While Not tempStr.StartsWith("</form") And fileReader.EndOfStream = False
                        tempStr = fileReader.ReadLine()
                        countDiv(div_count, tempStr)
                        form &= tempStr & vbCrLf
                    End While

                ElseIf InStr(tempStr, """./") Then
                    Dim i1, i2 As Integer
                    ' fileBaseName is the page name without folder or extension, so "sub/page"
                    ' gives "page". It is used to recognise the page's own script tag.
                    Dim fileBaseName As String = LiteFullFileName
                    i1 = LiteFullFileName.LastIndexOf("/")
                    i2 = LiteFullFileName.LastIndexOf("\")
                    If i1 <> -1 Then fileBaseName = LiteFullFileName.Substring(i1 + 1)
                    If i2 <> -1 Then fileBaseName = LiteFullFileName.Substring(i2 + 1)

                    ' The page's own script is pointed at the copy, named with the flattened file
                    ' name, that is written into the admin folder at the end of this method.
                    If tempStr.StartsWith("<script") And InStr(tempStr, "./" & fileBaseName & ".js") Then
                        tempStr = "<script type=""text/javascript"" src=""./" & LiteFileName & ".js""></script>"
                        BodyContent &= tempStr & vbCrLf
                    Else
                        ' Other relative paths get "../" plus the page's folder: in
                        ' "sub/page.html", "./img.png" becomes "../sub/img.png".
                        tempStr = tempStr.Replace("""./", """../" & onlyFilePath)
                        BodyContent &= tempStr & vbCrLf
                    End If

                Else
                    BodyContent &= tempStr & vbCrLf
                End If
                ' Reads ahead before the Until test. The line containing "</body" ends the loop
                ' and stays in tempStr for BodyEnd. If no such line exists, ReadLine returns
                ' Nothing at end of file, and the next string call throws.
                tempStr = fileReader.ReadLine()
                countDiv(div_count, tempStr)
            Loop Until InStr(tempStr, "</body")

            'generation du xml
            xml &= "</page>"

            'generation manage php

            htmlPage = Me.sessionCheck & vbCrLf

            ' The PHP manager loads the XML file written below under the same flattened name, so
            ' writeXMLValue can print each stored value.
            htmlPage = htmlPage & "<?php" & vbCrLf
            htmlPage = htmlPage & "include_once(""WebCreatorOnlineManager.php"");" & vbCrLf
            htmlPage = htmlPage & "$manager = new WebCreatorOnlineManager();" & vbCrLf
            htmlPage = htmlPage & "$manager->loadCurrentXML(""./" & LiteFileName & ".xml"");" & vbCrLf
            htmlPage = htmlPage & "?>" & vbCrLf & vbCrLf
            htmlPage = htmlPage & "<!doctype html> " & vbCrLf & vbCrLf
            htmlPage = htmlPage & "<head>" & vbCrLf
            htmlPage = htmlPage & "<title><?php $manager->writeXMLValue(""LMTextTitle""); ?></title>" & vbCrLf
            htmlPage = htmlPage & "<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />" & vbCrLf
            htmlPage = htmlPage & "<meta http-equiv=""imagetoolbar"" content=""no"" />" & vbCrLf
            htmlPage = htmlPage & "<meta http-equiv=""imagetoolbar"" content=""false"" />" & vbCrLf
            htmlPage = htmlPage & "<meta name=""generator"" content=""DALSATIX Web Creator Pro, Version:6"" />" & vbCrLf
            ' Links the original page's stylesheet from the site folder, keeping the original path
            ' with its folders.
            htmlPage = htmlPage & "<link rel=""stylesheet"" type=""text/css"" href=""../" & LiteFullFileName & ".css""  />"
            htmlPage = htmlPage & vbCrLf
            htmlPage = htmlPage & "<link rel=""stylesheet"" type=""text/css"" href=""css/style01.css"" />" & vbCrLf
            htmlPage = htmlPage & "<script type=""text/javascript"" src=""jquery-1.4.2.min.js""></script>" & vbCrLf
            htmlPage = htmlPage & "<script type=""text/javascript"" src=""sitecreator.js""></script><noscript><br /></noscript>" & vbCrLf
            htmlPage = htmlPage & "</head>" & vbCrLf & vbCrLf
            ' Places the head scripts collected earlier, with their paths already rewritten.
            htmlPage = htmlPage & IntroScripts
            ' Defines LMObjectClick to do nothing and return false, so any call to it from the
            ' copied page content has no effect.
            htmlPage = htmlPage & "<script type=""text/javascript"">function LMObjectClick(id,idxbr){return false;}</script>" & vbCrLf
            htmlPage = htmlPage & "<script type=""text/javascript"" src=""./jscripts/tiny_mce/tiny_mce.js""></script>" & vbCrLf
            htmlPage = htmlPage & "<script type=""text/javascript""> " & vbCrLf
            htmlPage = htmlPage & "var lastzindex=-1;" & vbCrLf
            htmlPage = htmlPage & "var lastid="""";" & vbCrLf
            htmlPage = htmlPage & "" & vbCrLf
            ' Once the document is ready, TinyMCE turns every textarea into an editor. Clicking an
            ' editor restores the z-index of the div raised last, lifts the clicked div and its
            ' external toolbar to 1000, and moves the toolbar down when it would sit above the top
            ' of the page.
            htmlPage = htmlPage & "$(document).ready(function() {" & vbCrLf
            htmlPage = htmlPage & "" & vbCrLf
            htmlPage = htmlPage & "       tinyMCE.init({ " & vbCrLf
            htmlPage = htmlPage & "            mode : ""textareas""," & vbCrLf
            htmlPage = htmlPage & "            theme : ""advanced""," & vbCrLf
            htmlPage = htmlPage & "            skin : ""o2k7""," & vbCrLf
            htmlPage = htmlPage & "            skin_variant : ""silver""," & vbCrLf
            htmlPage = htmlPage & "            content_css : ""css/content.css""," & vbCrLf
            htmlPage = htmlPage & "            theme_advanced_toolbar_location : ""external""," & vbCrLf
            htmlPage = htmlPage & "            theme_advanced_toolbar_align : ""left""," & vbCrLf
            htmlPage = htmlPage & "            setup : function(ed) {" & vbCrLf
            htmlPage = htmlPage & "               ed.onClick.add(function(ed) {" & vbCrLf
            htmlPage = htmlPage & "                  if(lastid!="""") {" & vbCrLf
            htmlPage = htmlPage & "                     var txt = document.getElementById(lastid);" & vbCrLf
            htmlPage = htmlPage & "                     txt.style.zIndex=lastzindex;" & vbCrLf
            htmlPage = htmlPage & "                  }" & vbCrLf
            htmlPage = htmlPage & "" & vbCrLf
            htmlPage = htmlPage & "                  var id=ed.id.substring(2);" & vbCrLf
            htmlPage = htmlPage & "                  var txt = document.getElementById(id);" & vbCrLf
            htmlPage = htmlPage & "" & vbCrLf
            htmlPage = htmlPage & "                  lastzindex=txt.style.zIndex;" & vbCrLf
            htmlPage = htmlPage & "                  lastid=id;" & vbCrLf
            htmlPage = htmlPage & "                  txt.style.zIndex=1000;" & vbCrLf
            htmlPage = htmlPage & "" & vbCrLf
            htmlPage = htmlPage & "                  var bar = document.getElementById(""TA""+id+""_external"");" & vbCrLf
            htmlPage = htmlPage & "                  bar.style.zIndex=1000;" & vbCrLf
            htmlPage = htmlPage & "                  if(txt.offsetTop-bar.offsetHeight < 0) {" & vbCrLf
            htmlPage = htmlPage & "                     bar.style.top=txt.offsetHeight + ""px"";" & vbCrLf
            htmlPage = htmlPage & "                  }" & vbCrLf
            htmlPage = htmlPage & "               });" & vbCrLf
            htmlPage = htmlPage & "            }" & vbCrLf
            htmlPage = htmlPage & "       });" & vbCrLf
            htmlPage = htmlPage & "});" & vbCrLf
            htmlPage = htmlPage & "" & vbCrLf
            htmlPage = htmlPage & "</script> " & vbCrLf
            htmlPage = htmlPage & "" & vbCrLf
            htmlPage = htmlPage & "<html>" & vbCrLf
            htmlPage = htmlPage & "<body class='bodySC'> " & vbCrLf
            ' The form wraps the title field and all the generated textareas, because BodyContent
            ' is written between this opening tag and the "</form>" in BodyEnd. The hidden fields
            ' pass updatePage.php the original page, the XML file and the page to return to.
            htmlPage = htmlPage & "<form id=""FormUpdateXMLHTML"" method=""post"" action=""./updatePage.php"">" & vbCrLf
            htmlPage = htmlPage & "<input id=""HiddenHTMLPage"" name=""HiddenHTMLPage"" type=""hidden"" value=""../" & fileName & """ />" & vbCrLf
            htmlPage = htmlPage & "<input id=""HiddenXMLPage"" name=""HiddenXMLPage"" type=""hidden"" value=""./" & LiteFileName & ".xml"" />" & vbCrLf
            htmlPage = htmlPage & "<input id=""HiddenBackPage"" name=""HiddenBackPage"" type=""hidden"" value=""./manage.php"" />" & vbCrLf
            htmlPage = htmlPage & "" & vbCrLf
            htmlPage = htmlPage & "<div id=""Container"">" & vbCrLf
            htmlPage = htmlPage & "  <div id=""ContentTop""></div>" & vbCrLf
            htmlPage = htmlPage & "  <div id=""Content"">" & vbCrLf
            htmlPage = htmlPage & "      <div id=""BoxBlack"" style=""padding-left:10px; padding-top:10px;"">" & vbCrLf
            htmlPage = htmlPage & "          <table>" & vbCrLf
            htmlPage = htmlPage & "          <tr>" & vbCrLf
            htmlPage = htmlPage & "          " & vbTab & "<td style=""width:520px;"">" & vbCrLf
            htmlPage = htmlPage & "          " & vbTab & vbTab & "<h3>Enregistrement de la page</h3>" & vbCrLf
            htmlPage = htmlPage & "          " & vbTab & vbTab & "<h4>Veuillez enregistrer la page pour finaliser l'&eacute;dition de votre page</h4>" & vbCrLf
            htmlPage = htmlPage & "          " & vbTab & "</td>" & vbCrLf
            htmlPage = htmlPage & "          " & vbTab & "<td style=""width:200px;"">" & vbCrLf
            htmlPage = htmlPage & "                  <image id=""ButOk"" " & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & vbTab & "src=""images/But_Green_Enregistrer.png"" " & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & vbTab & "onmouseover=""return ChangeImg(this,'images/But_Green_Enregistrer_Over.png');"" " & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & vbTab & "onmouseout=""return ChangeImg(this,'images/But_Green_Enregistrer.png');"" " & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & vbTab & "onclick=""javascript:document.getElementById('FormUpdateXMLHTML').submit()"" />" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & "</td>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & "<td style=""width:30px;""></td>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & "<td style=""width:10px;""></td>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & "<td style=""width:120px;"">" & vbCrLf
            htmlPage = htmlPage & "                  <image id=""ButCancel"" src=""images/But_Grey_Annuler.png"" " & vbCrLf
            htmlPage = htmlPage & "              " & vbTab & " onmouseover=""return ChangeImg(this,'images/But_Grey_Annuler_Over.png');"" " & vbCrLf
            htmlPage = htmlPage & "              " & vbTab & " onmouseout=""return ChangeImg(this,'images/But_Grey_Annuler.png');"" " & vbCrLf
            htmlPage = htmlPage & "          " & vbTab & " " & vbTab & " onclick=""javascript:location='manage.php'"" />" & vbCrLf
            htmlPage = htmlPage & "          " & vbTab & "</td>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & vbTab & "<td style=""width:30px;""></td>" & vbCrLf
            htmlPage = htmlPage & "          </tr>" & vbCrLf
            htmlPage = htmlPage & "         </table>" & vbCrLf
            htmlPage = htmlPage & "      </div>" & vbCrLf
            htmlPage = htmlPage & vbTab & "  <div style=""float:left;padding-left:30px;padding-top:10px;padding-BOTTOM:10px;font-family:Arial, Helvetica, sans-serif; font-size:14px; color:#333333; width: 900px;"">" & vbCrLf
            htmlPage = htmlPage & vbTab & "  <table>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & "  <tr>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & "<td style=""width:30px;""></td>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & "  <td style=""width:250px;text-align: right""><h4>Titre de la page</h4></td>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & "  <td style=""width:15px;"">&nbsp;</td>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & "  <td style=""width:185px;"">" & vbCrLf
            ' Pre-fills the title field from the same LMTextTitle value that the XML holds.
            htmlPage = htmlPage & "               <input id=""LMTextTitle"" name=""LMTextTitle"" type=""text"" value=""<?php $manager->writeXMLValue(""LMTextTitle""); ?>"" style=""width:334px;"" />" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & vbTab & "  </td>" & vbCrLf
            htmlPage = htmlPage & vbTab & vbTab & "  </tr>" & vbCrLf
            htmlPage = htmlPage & vbTab & "  </table>" & vbCrLf
            htmlPage = htmlPage & vbTab & "  </div>" & vbCrLf
            htmlPage = htmlPage & " </div>" & vbCrLf
            htmlPage = htmlPage & "  <div style=""clear:left;""></div>" & vbCrLf
            htmlPage = htmlPage & "  <div id=""ContentBottom"" style=""padding-bottom:50px;""></div>" & vbCrLf
            htmlPage = htmlPage & "</div>" & vbCrLf
            htmlPage = htmlPage & "<div style=""clear:left;""></div>" & vbCrLf
            htmlPage = htmlPage & "<br />" & vbCrLf
            htmlPage = htmlPage & "<br />" & vbCrLf
            htmlPage = htmlPage & "<br />" & vbCrLf
            ' This div holds BodyContent. BodyEnd closes it, then closes the form, then adds the
            ' original "</body" line kept in tempStr, and finally "</html>".
            htmlPage = htmlPage & "<div style=""position:relative;float:left;"">" & vbCrLf
            BodyEnd &= "</div>" & vbCrLf
            BodyEnd &= "</form>" & vbCrLf
            BodyEnd = BodyEnd & tempStr & vbCrLf
            BodyEnd &= "</html>" & vbCrLf


            '***************************
            'ecrit fichier sur le disque
            '**************************

            xml = HTMLSpecialChars(xml)

            ' Output files are named after the flattened name, so "sub/page.html" produces
            ' admin\sub_page.xml and admin\sub_page.php. Each run overwrites them.
            Dim fileNameXML As String = Me.processPath & "admin\" & LiteFileName & ".xml"
            Dim writerXML As New System.IO.StreamWriter(fileNameXML, False, System.Text.Encoding.UTF8)
            writerXML.Write(xml)
            writerXML.Close()

            Dim fileNamePHP As String = Me.processPath & "admin\" & LiteFileName & ".php"
            Dim writerPHP As New System.IO.StreamWriter(fileNamePHP, False, System.Text.Encoding.UTF8)
            writerPHP.Write(htmlPage & BodyContent & BodyEnd)
            writerPHP.Close()

            fileReader.Close()


            Dim jsFileName As String = LiteFileName & ".js"
            ' The page's own script is copied only when a .js file with the page's path and base
            ' name exists next to it.
            Dim jsSourceFileName As String = Me.processPath & LiteFullFileName & ".js"
            Dim jsDestFileName As String = Me.processPath & "admin\" & jsFileName
            If System.IO.File.Exists(jsSourceFileName) Then
                Dim fileJSReader As New System.IO.StreamReader(jsSourceFileName, System.Text.Encoding.UTF8)
                Dim fileJSWriter As New System.IO.StreamWriter(jsDestFileName, False, System.Text.Encoding.UTF8)

                While Not fileJSReader.EndOfStream
                    tempStr = fileJSReader.ReadLine()
                    ' Paths in the script get only "../", without the page's subfolder, unlike the
                    ' body links.
                    If InStr(tempStr, """./") Then
                        tempStr = tempStr.Replace("""./", """../")
                    End If
                    fileJSWriter.Write(tempStr & vbCrLf)
                End While
                fileJSReader.Close()
                fileJSWriter.Close()
            End If

            ' Returns True once the files are written. Errors during the scan or the writes
            ' surface as exceptions.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks whether or not a page is a frame, based on the contents 
    ''' of the page
    ''' </summary>
    ''' <param name="fileName">Filename of the page to check</param>
    ''' <returns>A boolean indicating whether or not the page is a frame</returns>
    ''' <remarks></remarks>
    Private Function checkIfFramedPage(ByVal fileName As String) As Boolean
        ' A missing file counts as not framed.
        If IO.File.Exists(processPath & fileName) Then
            Dim fileReader As New System.IO.StreamReader(processPath & fileName, System.Text.Encoding.UTF8)
            ' The whole file is searched case-sensitively for FRAME SRC=" followed by a quote.
            ' Because this is a plain substring search, IFRAME SRC=" also matches.
            Dim pos As Integer = InStr(fileReader.ReadToEnd, "FRAME SRC=""")
            fileReader.Close()

            If pos = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Generates the addition files that are needed by the admin interface 
    ''' and manage page
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GenerateAdminEssentials()
        ' The copy runs before password.php is generated. This creates the admin folder, and it
        ' means a template file with the same name is overwritten by the generated credentials
        ' file.
        XCopyBranch(Me.adminPath, Me.processPath & "admin")
        generatePasswordPHP()
    End Sub

    ''' <summary>
    ''' Copys the specified folder to the specified location
    ''' </summary>
    ''' <param name="src">File source path</param>
    ''' <param name="dst">Destination path</param>
    ''' <returns>Number of files copied, an exception on error</returns>
    ''' <remarks></remarks>
    Private Function XCopyBranch(ByVal src As String, ByVal dst As String) As Integer
        ' The count includes a created destination folder as well as the copied files.
        Dim count As Integer = 0
        Dim dirSrc As New System.IO.DirectoryInfo(src)
        If dirSrc.Exists = False Then
            Throw New Exception("XCopyBranch: Source folder (" & src & ") does not exist")
        End If

        Dim dirDst As New System.IO.DirectoryInfo(dst)
        If dirDst.Exists = False Then
            dirDst.Create()
            count += 1
        End If

        'loop through each file to check/sync it
        For Each fiSrc As System.IO.FileInfo In dirSrc.GetFiles
            Dim fileDst As String
            ' dst is joined with "\", so it should not end with a separator;
            ' GenerateAdminEssentials passes "...admin" without one.
            fileDst = dst & "\" & fiSrc.Name
            If System.IO.File.Exists(fileDst) Then
                'file already exists, check it matches
                'just check the size and date, should be enough
                'unless you are really paranoid...
                Dim fiDst As New System.IO.FileInfo(fileDst)
                ' Equal size and equal UTC last-write time count as already synced. CopyTo keeps
                ' the source's last-write time, so a second run skips files it copied before.
                If fiDst.Length = fiSrc.Length And fiDst.LastWriteTimeUtc = fiSrc.LastWriteTimeUtc Then
                    'file matches, no copy
                    GoTo continueLoop
                End If
            End If
            fiSrc.CopyTo(fileDst, True)
            count += 1

' Target for skipping the copy of a matching file.
continueLoop:
        Next

        'loop through each sub-folder, and recurse into it
        For Each diSrcSub As System.IO.DirectoryInfo In dirSrc.GetDirectories
            Dim pathDstSub As String
            pathDstSub = dst & "\" & diSrcSub.Name
            ' Each subfolder adds its own count. A new destination with two files and one new
            ' subfolder holding one file gives 1 + 2 + (1 + 1) = 5.
            count = count + XCopyBranch(diSrcSub.FullName, pathDstSub)
        Next

        Return count
    End Function
End Class
