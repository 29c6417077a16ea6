Module Program

    ''' <summary>
    ''' Writes the admin interface of a published site, as the site creator program does
    ''' </summary>
    ''' <param name="args">Project folder (holding Web\), admin files folder, username, password</param>
    ''' <remarks></remarks>
    Sub Main(ByVal args() As String)
        If args.Length <> 4 Then
            Console.Error.WriteLine("usage: LMAdminExample <project folder/> <admin files folder> <username> <password>")
            Environment.ExitCode = 1
            Return
        End If

        Dim projectPath As String = IO.Path.GetFullPath(args(0))
        Dim generator As New LMAdminManagement.adminGenerator(projectPath, IO.Path.GetFullPath(args(1)), args(2), args(3))
        Dim pages() As IO.FileInfo = New IO.DirectoryInfo(projectPath & "Web").GetFiles("*.html")

        generator.GenerateAdminEssentials()
        For Each page As IO.FileInfo In pages
            generator.GeneratePHPAdminPage(page.Name)
        Next
        generator.GenerateManage(pages)
        generator.writeRedirectIndex()

        Console.WriteLine("Admin written to " & IO.Path.Combine(projectPath, "Web", "admin"))
    End Sub

End Module
