' The DM client's part: loads the plug-in, builds the document menu for the documents given as
' arguments (files, or folders of versions), chooses each verb a plug-in added, and unloads it.
Public Module Client
    Sub Main(args As String())
        Dim app As New Application, profiles As New DocProfiles(args), menu = ClientMenu()
        Dim plugin = Load(app)
        Console.WriteLine("Connected sinks: " & app.Sinks.Count)
        Dim added = AddMenuItems(app, profiles, menu)
        For i = 1 To menu.Count
            With menu.Item(i)
                Console.WriteLine(If(.Special = MenuItemSpecial.MENU_SEPARATOR, "----------", .Caption & "  [" & .State.ToString() & "]"))
            End With
        Next
        Choose(added, profiles)
        Try
            plugin.Terminate(app)
            Console.WriteLine("Terminate: done")
        Catch ex As Exception
            Console.WriteLine("Terminate raised: " & ex.Message)
        End Try
    End Sub

    ' Creates the plug-in by its ProgID and starts it.
    Function Load(app As Application) As Object
        Load = CreateObject("OTConvertPDF.clsMenu")
        Load.Init(app)
    End Function

    Function ClientMenu() As ControlMenu
        ClientMenu = New ControlMenu
        Dim after = ""
        For Each verb In {"Open", "DisplayProfile", "CheckOut"}
            ClientMenu.AddVerb("DOCSOPEN." & verb, verb, "DOCSOPEN.DOCUMENT", after, MenuItemSpecial.MENU_NORMAL)
            after = "DOCSOPEN." & verb
        Next
    End Function

    ' Asks each connected sink for its items; returns the enabled verbs added, each with its sink.
    Function AddMenuItems(app As Application, profiles As IDocProfiles, menu As ControlMenu) As Dictionary(Of String, Object)
        Dim added As New Dictionary(Of String, Object)
        For Each sink As IOMDocumentMenuSink In app.Sinks
            Dim before = Enumerable.Range(1, menu.Count).Select(Function(i) menu.Item(i).ID).ToList()
            sink.GetMenuItems(profiles, menu)
            For i = 1 To menu.Count
                Dim verb = menu.Item(i)
                If Not before.Contains(verb.ID) And verb.Special = MenuItemSpecial.MENU_NORMAL And verb.State = MenuItemState.MENU_ENABLED Then added(verb.ID) = sink
            Next
        Next
        Return added
    End Function

    ' Chooses each verb on its sink, as a person clicking it would.
    Sub Choose(added As Dictionary(Of String, Object), profiles As IDocProfiles)
        For Each verb In added
            verb.Value.ExecuteMenuItem(profiles, verb.Key)
        Next
    End Sub
End Module
