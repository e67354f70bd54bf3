Imports System.IO
Imports Microsoft.Win32
Imports Xunit

' One class: the tests share Console and the registry, so they must not run side by side.
Public Class Module1Tests
    Implements IDisposable

    ''' <summary>
    ''' The tests write a fake Inno Setup uninstall entry under this HKLM key, and Dispose deletes
    ''' the whole subtree afterwards.
    ''' </summary>
    Private Const Entry As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\Test_is1"
    Private Const Success As String = "Die Dateiendung .fmpx wurde erfolgreich registriert."
    Private Const Failure As String = "Die Dateiendung .fmpx konnte nicht registriert werden."
    ''' <summary>
    ''' The GUID in "N" format has no hyphens, which keeps the folder unique per test instance; the
    ''' space in the name means the expected shell command must quote the path.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "Register FMPX " & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so each test gets its own folder containing an
    ''' empty FormPrinter.exe.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "FormPrinter.exe"), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False means a missing key does not throw, so cleanup also works after the
        ' failure test, where no .fmpx or FMPX.File key was ever created.
        Registry.LocalMachine.DeleteSubKeyTree(Entry, False)
        Registry.ClassesRoot.DeleteSubKeyTree(".fmpx", False)
        Registry.ClassesRoot.DeleteSubKeyTree("FMPX.File", False)
        Directory.Delete(folder, True)
    End Sub

    Private Sub AddEntry(displayName As String, appPath As String)
        Using key = Registry.LocalMachine.CreateSubKey(Entry)
            ' Passing Nothing leaves DisplayName absent, which is one of the failure cases.
            If displayName IsNot Nothing Then key.SetValue("DisplayName", displayName)
            key.SetValue("Inno Setup: App Path", appPath)
        End Using
    End Sub

    Private Function RunMain() As String
        Dim output As New StringWriter()
        Dim original = Console.Out
        ' The Finally restores the real writer even if Main throws, so later tests still write to
        ' the console.
        Console.SetOut(output)
        Try
            Module1.Main()
        Finally
            Console.SetOut(original)
        End Try
        Return output.ToString()
    End Function

    Private Function ClassesRootValue(key As String, name As String) As Object
        Using k = Registry.ClassesRoot.OpenSubKey(key)
            ' The null-conditional operator returns Nothing when the key is absent, instead of
            ' throwing.
            Return k?.GetValue(name)
        End Using
    End Function

    <Fact>
    Public Sub MainRegistersFmpxForTheInstalledFolder()
        ' The display name differs in case and carries a version suffix, yet Main is expected to
        ' accept it.
        AddEntry("FORMPRINTER 2.1", folder)

        Assert.Contains(Success, RunMain())
        Assert.Equal("FMPX.File", ClassesRootValue(".fmpx", ""))
        Assert.Equal("text/plain", ClassesRootValue(".fmpx", "Content Type"))
        Assert.Equal("text", ClassesRootValue(".fmpx", "PerceivedType"))
        Assert.Equal("", ClassesRootValue(".fmpx\ShellNew", "Nullfile"))
        Assert.Equal("Formulardatei", ClassesRootValue("FMPX.File", ""))
        Assert.Equal("""" & folder & "\FormPrinter.exe"" ""%1""", ClassesRootValue("FMPX.File\shell\open\command", ""))
        Assert.Equal("""" & folder & "\FileIcon.ico""", ClassesRootValue("FMPX.File\DefaultIcon", ""))
    End Sub

    <Fact>
    Public Sub MainFailsWithoutAMatchingInstallation()
        Dim staleFolder = Path.Combine(folder, "gone")
        ' No entry; an entry without DisplayName; a stale entry whose folder lacks the exe.
        For Each values In New String()() {Nothing, New String() {Nothing, folder}, New String() {"FormPrinter", staleFolder}}
            ' Every row writes to the same Entry key, so the third row overwrites the App Path
            ' with a folder that was never created.
            If values IsNot Nothing Then AddEntry(values(0), values(1))
            Assert.Contains(Failure, RunMain())
            Assert.Null(Registry.ClassesRoot.OpenSubKey(".fmpx"))
        Next
    End Sub
End Class
