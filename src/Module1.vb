Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Module Module1


    Enum Ausführung
        Manuell
        AutoUpdate

    End Enum

    ''' <summary>
    ''' Only one path succeeds: the folder is found, registration works, the shell is notified, and
    ''' Main exits early. A missing folder, a False result or any swallowed exception falls through
    ''' to the failure message below.
    ''' </summary>
    Public Sub Main()
        Try
            Dim FormPrinterPath As String
            ' SHCNE_ASSOCCHANGED with SHCNF_IDLIST and two null items tells Explorer that file
            ' associations changed, so new icons and open commands show without a restart.
            Dim SHCNE_ASSOCCHANGED As Integer = &H8000000
            Dim SHCNF_IDLIST As Integer = &H0
            FormPrinterPath = GetFormPrinterPath()
            If FormPrinterPath IsNot Nothing Then
                Console.WriteLine("Registriere die neue Dateiendung des FormPrinters (*.fmpx)")
                If Registerfile(".fmpx", "FMPX.File", "Formulardatei", FormPrinterPath & "\" & "FormPrinter.exe", FormPrinterPath & "\" & "FileIcon.ico") Then
                    SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, IntPtr.Zero, IntPtr.Zero)
                    Console.WriteLine("Die Dateiendung .fmpx wurde erfolgreich registriert.")
                    ' The pause keeps the console message readable for four seconds before the
                    ' window closes.
                    Thread.Sleep(4000)
                    Exit Sub
                End If

            End If
        Catch ex As Exception
        End Try
        Console.WriteLine("Die Dateiendung .fmpx konnte nicht registriert werden. Installieren Sie den " &
                              "FormPrinter ggf. neu.")
        Thread.Sleep(4000)
    End Sub

    ''' <summary>
    ''' Writes a batch file next to the executable and runs it hidden. Its three pings to localhost
    ''' give a delay of about two seconds before it deletes FormPrinter_Updater.exe and then the
    ''' batch file itself.
    ''' </summary>
    Private Sub DeleteMe()
        Dim cmdfile As StreamWriter
        Dim batchtext As String = "ping -n 3 127.0.0.1 " & vbNewLine
        batchtext &= "del FormPrinter_Updater.exe" & vbNewLine
        batchtext &= "del UpdaterClear.bat"

        Dim fs As New FileStream(My.Application.Info.DirectoryPath & "\" & "UpdaterClear.bat",
                                                         FileMode.Create)
        cmdfile = New StreamWriter(fs, Text.Encoding.ASCII)
        cmdfile.WriteLine(batchtext)
        cmdfile.Close()
        fs.Close()
        Shell(My.Application.Info.DirectoryPath & "\" & "UpdaterClear.bat", AppWinStyle.Hide)
        End

    End Sub

    ''' <summary>
    ''' Returns True only if every key and value below was written. Any registry error, such as
    ''' missing write rights to HKEY_CLASSES_ROOT, returns False and can leave some keys already
    ''' written.
    ''' </summary>
    Private Function Registerfile(ByVal endung As String, ByVal namedesdateityps As String,
                                  ByVal AnzeigenTyp As String, ByVal pfadzuprogramm As String, ByVal pfadzuicon As String) As Boolean
        Dim endungregistrierung, registrierungshell As RegistryKey, dateitypregistrierung, open, icon As RegistryKey
        Try
            'Endung registrieren
            Dim Endungsschlüssel, subkeycontenttype, standartzeichensatz, shellnewschlüssel As String

            Endungsschlüssel = endung
            shellnewschlüssel = endung & "\ShellNew"
            subkeycontenttype = "Content Type"
            standartzeichensatz = "text/plain"
            endungregistrierung = My.Computer.Registry.ClassesRoot.CreateSubKey(Endungsschlüssel)
            ' The extension's default value names the file-type key that holds the display name,
            ' open command and icon.
            endungregistrierung.SetValue("", namedesdateityps) ' Standartdateityp
            endungregistrierung.SetValue(subkeycontenttype, standartzeichensatz) 'Textbasierend
            endungregistrierung.SetValue("PerceivedType", "text")
            registrierungshell = My.Computer.Registry.ClassesRoot.CreateSubKey(shellnewschlüssel)
            ' A ShellNew key with a Nullfile value lets Explorer's New menu create an empty file
            ' of this type.
            registrierungshell.SetValue("Nullfile", "")
            'Definieren welche Programm einen das Programm öffnen soll
            Dim dateitypschlüssel, namedesdateitypsopen, standartprogrammopen, AnzeigenNamedateiTypOpen, iconkey, pfadzuiconpfad As String
            dateitypschlüssel = namedesdateityps
            namedesdateitypsopen = namedesdateityps & "\shell\open\command"
            iconkey = namedesdateityps & "\DefaultIcon"
            AnzeigenNamedateiTypOpen = AnzeigenTyp
            ' For C:\App\FormPrinter.exe this yields "C:\App\FormPrinter.exe" "%1". The quotes
            ' keep paths with spaces intact, and the shell replaces %1 with the clicked file.
            standartprogrammopen = """" & pfadzuprogramm & """" & " " & """" & "%1" & """"
            pfadzuiconpfad = """" & pfadzuicon & """"

            dateitypregistrierung = My.Computer.Registry.ClassesRoot.CreateSubKey(dateitypschlüssel)
            dateitypregistrierung.SetValue("", AnzeigenNamedateiTypOpen)
            open = My.Computer.Registry.ClassesRoot.CreateSubKey(namedesdateitypsopen)
            open.SetValue("", standartprogrammopen)
            icon = My.Computer.Registry.ClassesRoot.CreateSubKey(iconkey)
            icon.SetValue("", pfadzuiconpfad)

            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Keys not yet created when an exception hit are still Nothing, so the
            ' null-conditional Close skips them.
            For Each k As RegistryKey In {endungregistrierung, registrierungshell, dateitypregistrierung, open, icon}
                k?.Close()
            Next
        End Try

    End Function

    ''' <summary>
    ''' Returns the first Uninstall entry whose DisplayName contains "formprinter" in any case and
    ''' whose install-path value holds a FormPrinter.exe. Otherwise it returns Nothing, including
    ''' after any registry exception.
    ''' </summary>
    Public Function GetFormPrinterPath() As String
        Dim key As RegistryKey, uninstall As String = "Software\" &
          "Microsoft\Windows\CurrentVersion\Uninstall"
        Try
            Dim wert As String
            key = Registry.LocalMachine.OpenSubKey(uninstall)
            If key IsNot Nothing Then
                For Each name As String In key.GetSubKeyNames

                    Using schlüssel As RegistryKey = key.OpenSubKey(name)
                        wert = CStr(schlüssel.GetValue("DisplayName"))

                        If wert IsNot Nothing Then
                            If wert.ToLower.Contains("formprinter") Then
                                Dim innoPath As String = schlüssel.GetValue("Inno Setup: App Path")
                                If File.Exists(innoPath & "\FormPrinter.exe") Then Return innoPath

                            End If
                        End If
                    End Using

                Next
            End If
        Catch ex As System.Exception
        Finally
            key?.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' This is the shell32 notification call used by Main after registration.
    ''' </summary>
    Private Declare Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As Integer, ByVal uFlags As Integer, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)


End Module
