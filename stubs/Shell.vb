' Stand-ins for the Windows shell objects that Do_Action creates with CreateObject by their ProgIds.
Namespace Global.WindowsShell
    <Runtime.InteropServices.ProgId("WScript.Shell")>
    Public Class WshShell
        Public Function ExpandEnvironmentStrings(text As String) As String
            Return Environment.ExpandEnvironmentVariables(text)
        End Function

        ' Reads a value from Mono's registry; the name's last part names the value.
        Public Function RegRead(name As String) As Object
            Dim i = name.LastIndexOf("\")
            Dim value = Microsoft.Win32.Registry.GetValue(name.Substring(0, i), name.Substring(i + 1), Nothing)
            If value Is Nothing Then Throw New ArgumentException("Unable to open registry key """ & name & """ for reading.")
            Return value
        End Function
    End Class

    <Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function GetBaseName(path As String) As String
            Return IO.Path.GetFileNameWithoutExtension(path)
        End Function
    End Class
End Namespace
