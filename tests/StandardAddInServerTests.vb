' The registry value, the status file and the player's process are shared by the tests.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The add-in activated on the stand-in host, as the host's loader activates it.</summary>
Public MustInherit Class AddInOnHost
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each fact, so each test gets its own host
    ''' and server and no ribbon state carries over.
    ''' </summary>
    Protected ReadOnly App As New Inventor.Application
    Protected ReadOnly Server As New Global.BELDALIN.BELDALIN.StandardAddInServer

    Protected Function Tabs() As Inventor.RibbonTabs
        Return App.UserInterfaceManager.Ribbons.Item("ZeroDoc").RibbonTabs
    End Function

    ''' <summary>
    ''' FirstTime is True, as on the host's first load of the add-in.
    ''' </summary>
    Protected Sub Activate()
        Server.Activate(New Inventor.ApplicationAddInSite With {.Application = App}, True)
    End Sub
End Class

Public Class ActivateTests
    Inherits AddInOnHost

    <Fact>
    Sub AddsTrainingButtonOnBrasaroTab()
        Activate()
        ' The stub's Item gives Nothing for an unknown name, so a missing tab or panel fails the
        ' test here with a NullReferenceException.
        Dim panel = Tabs.Item("BRASAROTab").RibbonPanels.Item("BRASAROPanel")
        Assert.Equal("BRASAROPub2018Train", panel.CommandControls.Single().InternalName)
    End Sub

    <Fact>
    Sub ReusesTheTabAndPanelOfASibling()
        ' A sibling add-in has already made the tab and panel. The stub's Add does not refuse a
        ' duplicate name, so a second BRASAROTab would show up as a third entry in the list
        ' checked below.
        Dim siblingPanel = Tabs.Add("BRASARO", "BRASAROTab", "").RibbonPanels.Add("BRASARO Publishing", "BRASAROPanel", "")
        Tabs.Add("Other", "OtherTab", "")
        Activate()
        Assert.Equal({"BRASAROTab", "OtherTab"}, Tabs.Select(Function(t) t.InternalName))
        Assert.Equal("BRASAROPub2018Train", siblingPanel.CommandControls.Single().InternalName)
    End Sub
End Class

Public Class ButtonTests
    Inherits AddInOnHost
    Implements IDisposable

    Const Key = "HKEY_CURRENT_USER\Software\BRASARO Publishing\Inventor\Course Player\2018"
    ''' <summary>
    ''' The value is read when the instance is built, before RegisterPlayer overwrites it, so that
    ''' Dispose can put it back.
    ''' </summary>
    ReadOnly OldLocation As Object = Microsoft.Win32.Registry.GetValue(Key, "InstallLocation", Nothing)
    Private Player As Process

    ''' <summary>Registers a folder whose TrainingInv2018.exe writes where it runs to "started".</summary>
    Function RegisterPlayer() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        ' The file is a shell script under an .exe name. Because pwd prints the working directory,
        ' the test can check which folder the player was started in.
        File.WriteAllText(Path.Combine(folder, "TrainingInv2018.exe"), "#!/bin/sh" & vbLf & "pwd > started" & vbLf)
        ' WaitForExit makes sure the mode is set before the add-in can start the file.
        Process.Start("chmod", "+x """ & Path.Combine(folder, "TrainingInv2018.exe") & """").WaitForExit()
        Microsoft.Win32.Registry.SetValue(Key, "InstallLocation", folder)
        Return folder
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        ' Only ClickWhileThePlayerRunsStartsNothing sets Player, to its 60-second sleep process.
        If Player IsNot Nothing Then Player.Kill()
        If OldLocation Is Nothing Then
            ' Substring(18) drops "HKEY_CURRENT_USER\" (17 letters and the backslash) to give the
            ' subkey path under CurrentUser. The False argument lets the delete pass when the
            ' value is absent.
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Key.Substring(18)).DeleteValue("InstallLocation", False)
        Else
            Microsoft.Win32.Registry.SetValue(Key, "InstallLocation", OldLocation)
        End If
    End Sub

    <Fact>
    Sub ClickStartsThePlayerInItsRegisteredFolder()
        Dim folder = RegisterPlayer()
        Activate()
        App.CommandManager.ControlDefinitions.Item("BRASAROPub2018Train").Execute()
        Dim started = Path.Combine(folder, "started")
        ' The player runs on its own, so the loop polls up to 100 times at 100 ms, about 10
        ' seconds. It waits for content, not just the file, because the file can exist before pwd
        ' has written to it.
        For i = 1 To 100
            If File.Exists(started) AndAlso File.ReadAllText(started) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(folder, File.ReadAllText(started).Trim())
    End Sub

    <Fact>
    Sub ClickWhileThePlayerRunsStartsNothing()
        Dim running = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(running)
        File.Copy("/bin/sleep", Path.Combine(running, "TrainingInv2018.exe"))
        ' A copy of sleep, named as the player is, keeps running for 60 seconds while the button
        ' is clicked.
        Player = Process.Start(Path.Combine(running, "TrainingInv2018.exe"), "60")
        Dim folder = RegisterPlayer()
        Activate()
        App.CommandManager.ControlDefinitions.Item("BRASAROPub2018Train").Execute()
        ' An absence can't be polled for, so a fixed 2 seconds gives a wrongly started player time
        ' to write "started".
        Threading.Thread.Sleep(2000)
        Assert.False(File.Exists(Path.Combine(folder, "started")))
    End Sub
End Class

Public Class DeactivateTests
    Inherits AddInOnHost
    Implements IDisposable

    ReadOnly StatusFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
        "\BRASARO Publishing\Addins\Inventor 2018\"
    ReadOnly StatusFile As String = StatusFolder & "BRASAROStatus.txt"

    Sub New()
        ' Runs before each fact. With no status file the add-in starts from no stored status, and
        ' StatusFalsePausesNoSibling writes its own file after this.
        File.Delete(StatusFile)
        For Each name In {"Inventor Training by BRASARO Publishing", "BRASARO Sketch Tools", "BRASARO Off", "Other Tools"}
            ' Of the four add-ins, only "BRASARO Off" starts deactivated.
            App.ApplicationAddIns.Add(New Inventor.ApplicationAddIn With {.DisplayName = name, .Activated = name <> "BRASARO Off"})
        Next
        Activate()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        File.Delete(StatusFile)
    End Sub

    Function ActivatedAddIns() As String()
        Return App.ApplicationAddIns.Where(Function(a) a.Activated).Select(Function(a) a.DisplayName).ToArray()
    End Function

    ' Marshal.ReleaseComObject refuses the stand-in's objects, which are no COM objects.
    <Fact>
    Sub PausesActiveBrasaroSiblingsAndDeletesTheButton()
        ' The assertions that follow check what Deactivate has done before the exception.
        Assert.Throws(Of ArgumentException)(Sub() Server.Deactivate())
        ' Starting from Training, Sketch Tools and Other Tools activated, only the active BRASARO
        ' sibling, Sketch Tools, is paused. The add-in's own entry and Other Tools stay on.
        Assert.Equal({"Inventor Training by BRASARO Publishing", "Other Tools"}, ActivatedAddIns())
        Assert.Null(App.CommandManager.ControlDefinitions.Item("BRASAROPub2018Train"))
        Assert.Equal("True", File.ReadAllText(StatusFile))
    End Sub

    <Fact>
    Sub StatusFalsePausesNoSibling()
        ' WriteAllText does not create a missing folder.
        Directory.CreateDirectory(StatusFolder)
        File.WriteAllText(StatusFile, "False")
        Assert.Throws(Of ArgumentException)(Sub() Server.Deactivate())
        ' With "False" in the file, Sketch Tools stays activated and the file keeps its value.
        Assert.Equal({"Inventor Training by BRASARO Publishing", "BRASARO Sketch Tools", "Other Tools"}, ActivatedAddIns())
        Assert.Equal("False", File.ReadAllText(StatusFile))
    End Sub
End Class
