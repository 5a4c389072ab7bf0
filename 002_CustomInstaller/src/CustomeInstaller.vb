Imports System
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Collections
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Xml
Imports System.Reflection
Imports System.Text


<RunInstaller(True)> _
Public Class CustomeInstaller
    Inherits Installer

    ''' <summary>
    ''' Names of the two registry values written under the product's key in HKEY_LOCAL_MACHINE: one
    ''' holds the trial expiration hash, the other the machine-bound hash for full installs.
    ''' </summary>
    Private ReadOnly EXPRIATION_KEY As String = "Expiration 2.0"
    Private ReadOnly DESIGN_KEY As String = "Design 2.0"
    ''' <summary>
    ''' Appended to every string hashed in this class, so changing it changes every stored value and
    ''' any check made against them.
    ''' </summary>
    Private ReadOnly PPC_PLAINTEXT As String = "*$*987134897342349809087341"

    Public Sub New()
        MyBase.New()
        ' Mono's installutil sets no Context: the install parameters (Name=Value) come from its command line.
        Context = New InstallContext()
        For Each arg As String In Environment.GetCommandLineArgs()
            If arg.IndexOf("=") > 0 Then Context.Parameters(arg.Substring(0, arg.IndexOf("="))) = arg.Substring(arg.IndexOf("=") + 1)
        Next
    End Sub 'New

    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        Try
            ' Base install runs first; then, depending on InstallType, exactly one of the two
            ' registry hashes is written before the result is reported to the server.
            MyBase.Install(stateSaver)

            Dim AssemblyName As String = Context.Parameters.Item("Product")
            Dim InstallType As String = Context.Parameters.Item("InstallType")
            Dim InstallAction As String = Context.Parameters.Item("InstallAction")

            BuildSHA1Expiration(AssemblyName, InstallType)
            BuildDesignTimeSHA1(AssemblyName, InstallType)
            PostToMotherShip(AssemblyName, InstallAction, InstallType)
        Catch ex As InstallException
            ' Rethrowing InstallException lets the activation failure raised in PostToMotherShip
            ' fail the install; any other exception ends the remaining steps without failing it.
            Throw ex
        Catch ex As Exception

        End Try
    End Sub 'Install


    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        Try
            MyBase.Uninstall(savedState)
            Dim AssemblyName As String = Context.Parameters.Item("Product")
            Dim InstallType As String = Context.Parameters.Item("InstallType")
            Dim InstallAction As String = Context.Parameters.Item("InstallAction")

            ' Uninstall only reports to the server with the same parameters; it removes nothing
            ' from the registry.
            PostToMotherShip(AssemblyName, InstallAction, InstallType)
        Catch ex As InstallException
            Throw ex
        Catch ex As Exception

        End Try

    End Sub


    Public Overrides Sub Commit(ByVal savedState As IDictionary)
        MyBase.Commit(savedState)
    End Sub


    Public Overrides Sub Rollback(ByVal savedState As IDictionary)
        MyBase.Rollback(savedState)
    End Sub


    Private Sub Installer_AfterInstall(ByVal sender As Object, ByVal e As InstallEventArgs) Handles Me.AfterInstall
        ' Setup.ini is looked for beside this assembly, not in the working directory.
        Dim setupIni As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), "Setup.ini")
        RunAppManager(setupIni)
    End Sub

    Private Sub Installer_AfterUninstall(ByVal sender As Object, ByVal e As InstallEventArgs) Handles Me.AfterUninstall
        RunAppManager(Nothing)
    End Sub

    Private Sub RunAppManager(ByVal arg As String)
        Dim appManagerPath As String
        ' The default value of the App Paths entry holds the full executable path; without the
        ' entry, a message box is shown instead of launching.
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\CEAppMgr.exe")
        If key IsNot Nothing Then
            appManagerPath = key.GetValue("")
            key.Close()
        End If
        If Not appManagerPath Is Nothing Then
            If arg Is Nothing Then
                System.Diagnostics.Process.Start(appManagerPath)
            Else
                ' The argument is wrapped in double quotes so a path containing spaces reaches the
                ' app manager as one argument.
                System.Diagnostics.Process.Start(appManagerPath, String.Format("""{0}""", arg))
            End If
        Else
            MessageBox.Show("Could not find app manager")
        End If
    End Sub

    Private Sub PostToMotherShip(ByVal AssemblyName As String, ByVal InstallAction As String, ByVal InstallType As String)

        Dim sRegKey As String = GetRegKey(AssemblyName)
        Dim str As String

        Dim xmlDoc As New Xml.XmlDocument()
        Dim webServiceAddress As String
        ' The install parameter InstallManager points the reports at another server.
        Dim installManager As String = Context.Parameters.Item("InstallManager")
        ' In Visual Basic a missing parameter (Nothing) also equals "", so both cases use the
        ' default address.
        If installManager = "" Then installManager = "https://DalreNia.example/InstallManager.aspx"

        If sRegKey <> "" Then
            ' The stored product ID is sent in single quotes; all values are concatenated as
            ' given, e.g. "?InstallAction=Install&InstallType=Full&Product=P&RegKey='123'".
            webServiceAddress = installManager & "?InstallAction=" & InstallAction & "&InstallType=" & InstallType & "&Product=" & AssemblyName & "&RegKey='" & sRegKey & "'"
        Else
            webServiceAddress = installManager & "?InstallAction=" & InstallAction & "&InstallType=" & InstallType & "&Product=" & AssemblyName
        End If


        ' Load fetches the address and parses the reply as XML; the first ActivationResponse
        ' element anywhere in it supplies the result text.
        xmlDoc.Load(webServiceAddress)
        str = Trim(xmlDoc.SelectSingleNode("//ActivationResponse").InnerText)
        ' InstallType is compared case-insensitively ("full" matches), but InstallAction must be
        ' exactly "Install"; trial installs and uninstalls ignore the response.
        If UCase(InstallType) = "FULL" And InstallAction = "Install" Then
            If str = "Success" Then
                Dim strLogFileDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\"
                Dim strLogFile As String = strLogFileDir & "PostToMotherShip_log.txt"

                Dim msgLog As String

                ' False overwrites the log, so it only ever holds the latest successful post.
                Dim LogWriter As New System.IO.StreamWriter(strLogFile, False)
                msgLog = AssemblyName & ",Post to Web site succeed"

                Trace.WriteLine(msgLog)
                LogWriter.WriteLine(msgLog)
                LogWriter.Close()
            End If

            ' This InstallException passes through Install's rethrow, so an activation failure
            ' fails the whole install.
            If str <> "Success" Then
                Throw New InstallException("The Serial Number you entered could not be activated.  Please contact DalreNia to resolve this issue.  Error Message: " & str)
            End If
        End If
    End Sub

    Private Function GetRegKey(ByVal AssemblyName As String) As String
        Dim SoftwareKey As String = "SOFTWARE\DalreNia\" & AssemblyName
        Dim baseKey As RegistryKey
        baseKey = Registry.LocalMachine.OpenSubKey(SoftwareKey)
        ' A missing ProductID value yields "", which leaves RegKey out of the request.
        GetRegKey = baseKey.GetValue("ProductID", "")
        baseKey.Close()
    End Function

    Private Sub DeleteRegKey(ByVal AssemblyName As String)
        Dim SoftwareKey As String = "SOFTWARE\DalreNia\" & AssemblyName
        Registry.LocalMachine.DeleteSubKey(SoftwareKey)
    End Sub

    Private Function BuildSHA1Expiration(ByVal AssemblyName As String, ByVal InstallType As String) As Boolean
        ' Only non-full (trial) installs get an expiration value.
        If UCase(InstallType) <> "FULL" Then
            Dim sha1Hasher As SHA1 = New SHA1()
            Dim temp As String

            ' Rebuilding the date from year, month and day drops the time of day, so the
            ' expiration falls at midnight 60 days from today and its OLE Automation date is a
            ' whole number.
            Dim CurrentDate As New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
            Dim Expiration As DateTime = CurrentDate + (New TimeSpan(60, 0, 0, 0))
            Dim encryptCode As String = sha1Hasher.Encryp(Expiration.ToOADate.ToString & PPC_PLAINTEXT)
            Dim SoftwareKey As String = "SOFTWARE\DalreNia\" & AssemblyName
            Dim baseKey As RegistryKey = Registry.LocalMachine.CreateSubKey(SoftwareKey)
            temp = CStr(baseKey.GetValue(EXPRIATION_KEY))

            ' The value is written only when absent, so reinstalling does not move an existing
            ' expiration later.
            If temp = "" Then
                baseKey.SetValue(EXPRIATION_KEY, encryptCode)
            End If
            baseKey.Close()
        End If
    End Function

    Private Function BuildDesignTimeSHA1(ByVal AssemblyName As String, ByVal InstallType As String) As Boolean
        ' Full installs bind to the computer's host name; the value is overwritten on every
        ' install.
        If UCase(InstallType) = "FULL" Then
            Dim unicode As UnicodeEncoding = New UnicodeEncoding()
            Dim sha1Hasher As SHA1 = New SHA1()
            Dim machinename As String = System.Net.Dns.GetHostName
            Dim SoftwareKey As String = "SOFTWARE\DalreNia\" & AssemblyName
            Dim baseKey As RegistryKey = Registry.LocalMachine.CreateSubKey(SoftwareKey)
            Dim encryptCode As String = sha1Hasher.Encryp(machinename & PPC_PLAINTEXT)
            baseKey.SetValue(DESIGN_KEY, encryptCode)
            baseKey.Close()
        End If
    End Function


End Class
