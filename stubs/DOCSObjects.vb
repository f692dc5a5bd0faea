' Stand-in for the DM client's interop assemblies: what clsMenu calls, and what the client needs to
' hand it documents and a menu. A document is a file (one version) or a folder whose files are its
' versions in name order, the last one current.
Public Interface IApplication
End Interface

Public Class Application
    Implements IApplication
    Public ReadOnly Sinks As New List(Of Object)
End Class

Public Interface IOMEventHandler
    Sub Init(pApp As IApplication)
    Sub Terminate(pApp As IApplication)
End Interface

Public Interface IOMDocumentMenuSink
    Function ExecuteMenuItem(pProfiles As IDocProfiles, bstrCmdID As String) As Short
    Sub GetMenuItems(pProfiles As IDocProfiles, pMenu As ControlMenu)
    Sub SelectionChanged(pProfiles As IDocProfiles, pMenu As ControlMenu)
End Interface

Public Interface IDocProfiles
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(index As Integer) As Profile
End Interface

Public Class DocProfiles
    Implements IDocProfiles
    Private ReadOnly profiles As Profile()

    Public Sub New(ParamArray paths As String())
        profiles = paths.Select(Function(p) New Profile(p)).ToArray()
        Count = paths.Length
    End Sub

    Public ReadOnly Property Count As Integer Implements IDocProfiles.Count

    Default Public ReadOnly Property Item(index As Integer) As Profile Implements IDocProfiles.Item
        Get
            Return profiles(index - 1)
        End Get
    End Property
End Class

Public Enum DMVersionChooserFormParameter
    DM_VERSION_CHOOSER_SHOW_DEFAULT
End Enum

Public Class Profile
    Public ReadOnly Versions As New List(Of Version)

    Public Sub New(path As String)
        Dim files = If(IO.Directory.Exists(path), IO.Directory.GetFiles(path), {path})
        Versions.AddRange(files.OrderBy(Function(f) f).Select(Function(f) New Version(f)))
    End Sub

    Public ReadOnly Property CurrentVersion As Version
        Get
            Return Versions.LastOrDefault()
        End Get
    End Property

    ' The chooser form: reads the choice from standard input; an empty answer takes the current
    ' version, one naming no version gives Nothing, as a cancelled form does.
    Public Function ShowVersionChooserForm(param As DMVersionChooserFormParameter, title As String) As Version
        Console.WriteLine(title)
        For i = 1 To Versions.Count
            Console.WriteLine(i & ". " & IO.Path.GetFileName(Versions(i - 1).FilePath))
        Next
        Dim answer = Console.ReadLine()
        Return If(answer = "", CurrentVersion, Versions.ElementAtOrDefault(Val(answer) - 1))
    End Function
End Class

Public Class Version
    Private ReadOnly stored As String

    Public Sub New(path As String)
        stored = path
        FilePath = path
    End Sub

    Public Property FilePath As String

    ' Copies the stored file into the folder (the temp folder when Nothing) and names the copy.
    Public Sub DownloadFile(folder As String)
        FilePath = IO.Path.Combine(If(folder, IO.Path.GetTempPath()), IO.Path.GetFileName(stored))
        IO.File.Copy(stored, FilePath, True)
    End Sub
End Class

Public Enum MenuItemSpecial
    MENU_NORMAL
    MENU_SEPARATOR
End Enum

<Flags>
Public Enum MenuItemState
    MENU_ENABLED = 0
    MENU_DISABLED = 1
    MENU_GRAYED = 2
End Enum

Public Class Verb
    Public ID, Caption, Menu As String
    Public Special As MenuItemSpecial
    Public State As MenuItemState
End Class

Public Interface IBCEnumVerbs
    ReadOnly Property Count As Integer
    Function Item(index As Integer) As Verb
End Interface

Public Class ControlMenu
    Implements IBCEnumVerbs
    Private ReadOnly verbs As New List(Of Verb)

    Public Function GetMenu() As IBCEnumVerbs
        Return Me
    End Function

    Public ReadOnly Property Count As Integer Implements IBCEnumVerbs.Count
        Get
            Return verbs.Count
        End Get
    End Property

    Public Function Item(index As Integer) As Verb Implements IBCEnumVerbs.Item
        Return verbs(index - 1)
    End Function

    ' Inserts the verb right after the one whose ID is afterId, or first when there is none.
    Public Sub AddVerb(id As String, caption As String, menu As String, afterId As String, special As MenuItemSpecial)
        verbs.Insert(verbs.FindIndex(Function(v) v.ID = afterId) + 1, New Verb With {.ID = id, .Caption = caption, .Menu = menu, .Special = special})
    End Sub

    Public Sub ChangeState(id As String, state As MenuItemState)
        verbs.Find(Function(v) v.ID = id).State = state
    End Sub
End Class

Namespace Global.Hummingbird.DM.Extensions.Interop.VHELPER
    Public Class VBConnector
        Public Function Connect(app As DOCSObjects.Application, sink As Object) As Integer
            app.Sinks.Add(sink)
            Return app.Sinks.Count
        End Function
    End Class
End Namespace
