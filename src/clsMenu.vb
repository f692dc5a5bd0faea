' Adds a "Convert to PDF" command to the DM host's document menu and opens the chosen document
' version in Foxit PDF Editor. Init connects to the host and sets IfAddMenu. GetMenuItems inserts
' the command, grayed when the first selected profile's current version is already a PDF.
' ExecuteMenuItem passes each selected profile to Do_Action. Do_Action copies the file under a
' free name in the user's app data folder, deletes the download, and launches the editor found in
' the registry. Terminate releases the COM objects.
Imports Hummingbird.DM.Extensions.Interop.DOCSObjects
Imports System.Windows.Forms

Public Class clsMenu
    Implements IOMEventHandler
    Implements IOMDocumentMenuSink

    Private dmApp = New Hummingbird.DM.Extensions.Interop.DOCSObjects.Application
    Private connector = New Hummingbird.DM.Extensions.Interop.VHELPER.VBConnector
    Private InterfaceConnected As Integer
    ''' <summary>
    ''' Stays False unless Connect returns without throwing, and both GetMenuItems and
    ''' ExecuteMenuItem do nothing while it is False.
    ''' </summary>
    Private IfAddMenu As Boolean


    Public Sub New()
    End Sub

    Public Sub Init(ByVal pApp As IApplication) Implements Hummingbird.DM.Extensions.Interop.DOCSObjects.IOMEventHandler.Init

        Try
            InterfaceConnected = connector.Connect(pApp, Me)
            ' Reached only when Connect did not throw, so a failed connection leaves the menu
            ' untouched.
            IfAddMenu = True
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("Error loading Conver to pdf COM." & Environment.NewLine & " Please contact your IT Administrator immediately! " & ex.Message, "Error", MessageBoxButtons.OK)
        End Try
    End Sub


    Public Sub Terminate(ByVal pApp As IApplication) Implements Hummingbird.DM.Extensions.Interop.DOCSObjects.IOMEventHandler.Terminate

        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(dmApp)
        dmApp = Nothing

        InterfaceConnected = Nothing
        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(connector)
        connector = Nothing
        ' Forcing a collection and waiting for finalizers makes the released COM wrappers finalize
        ' now rather than at some later, unpredictable point.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' No value is ever assigned, so the function returns 0. An exception raised outside Do_Action,
    ''' such as from reading pProfiles.Count, ends the loop without any message.
    ''' </summary>
    Public Function ExecuteMenuItem(ByVal pProfiles As Hummingbird.DM.Extensions.Interop.DOCSObjects.IDocProfiles, ByVal bstrCmdID As String) As Short Implements Hummingbird.DM.Extensions.Interop.DOCSObjects.IOMDocumentMenuSink.ExecuteMenuItem
        Dim pidx As Integer


        Try
            If bstrCmdID = "DMFoxitConvertMenu.Call" And IfAddMenu = True Then
                ' The profiles collection is indexed from 1.
                For pidx = 1 To pProfiles.Count
                    Do_Action(pProfiles(pidx))
                Next
            End If

        Catch ex As Exception
        End Try

    End Function

    Public Sub GetMenuItems(ByVal pProfiles As Hummingbird.DM.Extensions.Interop.DOCSObjects.IDocProfiles, ByVal pMenu As Hummingbird.DM.Extensions.Interop.DOCSObjects.ControlMenu) Implements Hummingbird.DM.Extensions.Interop.DOCSObjects.IOMDocumentMenuSink.GetMenuItems

        Dim verbs As IBCEnumVerbs, i As Integer
        Dim pFormat As Version
        Dim sFileName As String

        Try
            verbs = pMenu.GetMenu()
            If pProfiles Is Nothing Then
                Exit Sub
            End If
            If pProfiles.Count = 0 Then
                Exit Sub
            End If
            ' With no existing verbs the menu is left unchanged.
            i = verbs.Count
            If i = 0 Then
                Exit Sub
            End If
            ' If the menu already holds the convert verb, it is left as it is.
            For ii = i To 1 Step -1
                If verbs.Item(ii).ID = "DMFoxitConvertMenu.Call" Then
                    Exit Sub
                End If

            Next
            If IfAddMenu = True Then
                ' The separator must be added first, because the next call names its ID in the
                ' same argument where this call names DOCSOPEN.DisplayProfile.
                pMenu.AddVerb("DMFoxitSpearator", "", "DOCSOPEN.DOCUMENT", "DOCSOPEN.DisplayProfile", MenuItemSpecial.MENU_SEPARATOR)
                pMenu.AddVerb("DMFoxitConvertMenu.Call", "Convert to PDF in Foxit PDF Editor", "DOCSOPEN.DOCUMENT", "DMFoxitSpearator", MenuItemSpecial.MENU_NORMAL)

                ' Only the first selected profile decides whether the command is enabled, even
                ' when several profiles are selected.
                pFormat = pProfiles(1).CurrentVersion
                If pFormat Is Nothing Then
                    Exit Sub
                End If
                sFileName = pFormat.FilePath
                ' For "C:\d\report.PDF" (length 15, last dot at 12), Right takes 3 characters,
                ' giving "PDF", and the case-insensitive compare returns 0, so the item is grayed.
                ' A path with no dot is compared whole.
                If (String.Compare(Right(sFileName, Len(sFileName) - InStrRev(sFileName, ".")), "pdf", True) = 0) Then
                    ' The two state flags are combined by adding them.
                    pMenu.ChangeState("DMFoxitConvertMenu.Call", MenuItemState.MENU_DISABLED + MenuItemState.MENU_GRAYED)
                Else

                    pMenu.ChangeState("DMFoxitConvertMenu.Call", MenuItemState.MENU_ENABLED)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "GetMenuItems")
        End Try

    End Sub


    Public Sub SelectionChanged(ByVal pProfiles As Hummingbird.DM.Extensions.Interop.DOCSObjects.IDocProfiles, ByVal pMenu As Hummingbird.DM.Extensions.Interop.DOCSObjects.ControlMenu) Implements Hummingbird.DM.Extensions.Interop.DOCSObjects.IOMDocumentMenuSink.SelectionChanged


    End Sub

    Private Sub Do_Action(ByRef pProf As Hummingbird.DM.Extensions.Interop.DOCSObjects.Profile)

        Try
            Dim pVers As Version
            Dim tmpFileName As String
            Dim tmpFileObj As String
            Dim newfilename As String

            Dim CopyFileName As String

            Dim ExtName As String

            Dim ConverToPdfPath As String
            Dim sPath As String
            ' When there is more than one version the user picks one. A Nothing result from the
            ' chooser is caught by the check below.
            If pProf.Versions.Count > 1 Then
                pVers = pProf.ShowVersionChooserForm(DMVersionChooserFormParameter.DM_VERSION_CHOOSER_SHOW_DEFAULT, "Version Selection")
            Else
                pVers = pProf.CurrentVersion
            End If
            If Not pVers Is Nothing Then
                pVers.DownloadFile(Nothing)
                sPath = CreateObject("WScript.Shell").ExpandEnvironmentStrings("%APPDATA%")
                sPath = sPath + "\Foxit Software\FoxitOT\"
                If Not System.IO.Directory.Exists(sPath) Then
                    MkDir(sPath)
                End If

                tmpFileName = CreateObject("Scripting.FileSystemObject").GetBaseName(pVers.FilePath)
                If pVers.FilePath = "" Then
                    Exit Sub
                End If
                ' ExtName keeps the dot: for "a.docx", 6 - 2 + 1 = 5 characters gives ".docx".
                ExtName = Right(pVers.FilePath, Len(pVers.FilePath) - InStrRev(pVers.FilePath, ".") + 1)
                newfilename = sPath + tmpFileName
                newfilename = newfilename + ExtName

                ' Dir returns "" when no file matches. If report.docx is taken, the loop tries
                ' report(1).docx, then report(2).docx, until a name is free.
                tmpFileObj = Dir(newfilename, FileAttribute.Normal)
                Dim i As Integer
                i = 1
                Do While tmpFileObj <> ""
                    newfilename = sPath + tmpFileName
                    newfilename = newfilename + "(" + i.ToString() + ")"
                    newfilename = newfilename + ExtName

                    tmpFileObj = Dir(newfilename, FileAttribute.Normal)
                    i = i + 1
                Loop
                FileCopy(pVers.FilePath, newfilename)
                ' Deleting after copying leaves the app data copy as the only local file.
                Kill(pVers.FilePath)
                ' The quotes keep a path with spaces as a single argument.
                CopyFileName = """" + newfilename + """"


                Dim targetPath, targetAppName As Object
                Dim objWS As Object
                objWS = CreateObject("Wscript.Shell")

                ' On a 64-bit OS the registry is read through the WOW6432Node view.
                If (System.Environment.Is64BitOperatingSystem) Then
                    targetAppName = objWS.RegRead("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Foxit Software\Foxit PDF Editor\InstallAppName")
                    targetPath = objWS.RegRead("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Foxit Software\Foxit PDF Editor\InstallPath")
                Else
                    targetAppName = objWS.RegRead("HKEY_LOCAL_MACHINE\SOFTWARE\Foxit Software\Foxit PDF Editor\InstallAppName")
                    targetPath = objWS.RegRead("HKEY_LOCAL_MACHINE\SOFTWARE\Foxit Software\Foxit PDF Editor\InstallPath")
                End If

                ' The two values are joined with no separator, so InstallPath must already end in
                ' a backslash.
                ConverToPdfPath = targetPath + targetAppName

                ' Disposing the Process object at End Using does not close the editor that Start
                ' launched.
                Using Myprocess As New Process()
                    With Myprocess.StartInfo
                        .UseShellExecute = True
                        .Arguments = CopyFileName
                        .FileName = ConverToPdfPath
                    End With
                    Myprocess.Start()
                End Using
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Foxit PDF Editor")
        End Try

    End Sub
End Class
