' The plug-in's jobs, run through it as the DM client in example/ loads and calls it.
Public Class PluginTests
    Private Const EditorKey = "HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Foxit Software\Foxit PDF Editor"
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly app As New Application, plugin = Client.Load(app), menu As ControlMenu = Client.ClientMenu()

    ' Each test has its own %APPDATA% and the PDF editor stand-in registered.
    Public Sub New()
        IO.Directory.CreateDirectory(folder & "/plan")
        Environment.SetEnvironmentVariable("APPDATA", folder)
        Microsoft.Win32.Registry.SetValue(EditorKey, "InstallPath", IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "/../../../../stubs/"))
        Microsoft.Win32.Registry.SetValue(EditorKey, "InstallAppName", "pdf-editor")
    End Sub

    Private Function Document(name As String) As String
        Document = folder & "/" & name
        IO.File.WriteAllText(Document, name)
    End Function

    Private Function Copied(name As String) As Boolean
        Return IO.File.Exists(folder & "/Foxit Software/FoxitOT/" & name)
    End Function

    ' Runs the action, closing each message box that it shows; returns their captions and texts.
    Private Shared Function Boxes(action As Action) As List(Of String)
        Dim shown As New List(Of String), timer As New Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box As Forms.Form In Forms.Application.OpenForms.Cast(Of Forms.Form).ToList()
                                       shown.Add(box.Text & ": " & box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        action()
        timer.Dispose()
        Return shown
    End Function

    ' Chooses the verbs added for the documents on a new menu; returns the message boxes shown.
    Private Function Convert(ParamArray documents As String()) As List(Of String)
        Dim profiles As New DocProfiles(documents), added = Client.AddMenuItems(app, profiles, Client.ClientMenu())
        Return Boxes(Sub() Client.Choose(added, profiles))
    End Function

    <Fact>
    Sub InitConnectsThePlugIn()
        Assert.Same(plugin, app.Sinks.Single())
    End Sub

    <Fact>
    Sub InitWithoutApplicationShowsErrorAndAddsNoMenu()
        Dim other = CreateObject("OTConvertPDF.clsMenu")
        Assert.StartsWith("Error: Error loading Conver to pdf COM.", Boxes(Sub() other.Init(Nothing)).Single())
        other.GetMenuItems(New DocProfiles(Document("a.docx")), menu)
        Assert.Equal(3, menu.Count)
    End Sub

    <Fact>
    Sub MenuGetsConvertVerbAfterProfile()
        Client.AddMenuItems(app, New DocProfiles(Document("report.docx")), menu)
        Assert.Equal("DOCSOPEN.Open DOCSOPEN.DisplayProfile DMFoxitSpearator DMFoxitConvertMenu.Call DOCSOPEN.CheckOut", String.Join(" ", Enumerable.Range(1, menu.Count).Select(Function(i) menu.Item(i).ID)))
        Assert.Equal(MenuItemSpecial.MENU_SEPARATOR, menu.Item(3).Special)
        Assert.Equal(MenuItemState.MENU_ENABLED, menu.Item(4).State)
    End Sub

    <Fact>
    Sub MenuBranches()
        ' No selection adds nothing.
        Client.AddMenuItems(app, New DocProfiles(), menu)
        Assert.Equal(3, menu.Count)
        ' A PDF first, in any case, greys the verb.
        Client.AddMenuItems(app, New DocProfiles(Document("scan.PDF"), Document("b.docx")), menu)
        Assert.Equal(MenuItemState.MENU_DISABLED Or MenuItemState.MENU_GRAYED, menu.Item(4).State)
        ' A menu that already holds the verb gets no second one, and the command still works.
        Dim profiles As New DocProfiles(Document("c.docx"))
        Client.AddMenuItems(app, profiles, menu)
        Assert.Equal(5, menu.Count)
        plugin.ExecuteMenuItem(profiles, "DMFoxitConvertMenu.Call")
        Assert.True(Copied("c.docx"))
    End Sub

    <Fact>
    Sub ConvertCopiesTheChosenVersionsAndOpensThem()
        Dim report = Document("report.docx"), first = Document("plan/plan-v1.docx"), temp = IO.Path.GetTempPath()
        Document("plan/plan-v2.docx")
        Console.SetIn(New IO.StringReader("1"))
        Assert.Empty(Convert(report, folder & "/plan"))
        Assert.True(Copied("report.docx") And Copied("plan-v1.docx") And IO.File.Exists(report) And IO.File.Exists(first))
        Assert.False(IO.File.Exists(temp & "report.docx") Or IO.File.Exists(temp & "plan-v1.docx"))
    End Sub

    <Fact>
    Sub ConvertBranches()
        ' A second copy of a document takes the next free name.
        Dim report = Document("report.docx")
        Convert(report)
        Assert.Empty(Convert(report))
        Assert.True(Copied("report(1).docx"))
        ' With no editor registered, the registry error shows.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\WOW6432Node\Foxit Software")
        Assert.StartsWith("Foxit PDF Editor: Unable to open registry key", Convert(report).Single())
    End Sub
End Class
