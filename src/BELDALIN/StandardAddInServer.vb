' Registers an Inventor add-in that puts one button on the ribbon shown when no document is open,
' and starts an external training program located through the registry when the button is clicked.
' Activate finds or creates the tab and panel, then adds the button. The button's OnExecute event
' reaches oButtonDefinition_OnExecute through WithEvents. Deactivate relies on the fields Activate
' filled: it reaches the add-in list through oTab, pauses other matching add-ins while a status
' file holds a flag, deletes the button, panel and tab, releases the COM references, then
' reactivates what it paused.
Imports System.Runtime.InteropServices
Imports Inventor

Namespace BELDALIN
    <ProgIdAttribute("BELDALIN.StandardAddInServer"), _
    GuidAttribute("93dcd7d4-62ac-4147-b4e2-d2547082bdab")> _
    Public Class StandardAddInServer
        Implements Inventor.ApplicationAddInServer

        ' Inventor application object.
        Private m_inventorApplication As Inventor.Application


        Private WithEvents m_uiEvents As Inventor.UserInterfaceEvents


        ''' <summary>
        ''' Created in Activate, handled by oButtonDefinition_OnExecute through WithEvents, and
        ''' deleted and released in Deactivate.
        ''' </summary>
        Private WithEvents oButtonDefinition As Inventor.ButtonDefinition

        ''' <summary>
        ''' Set in Activate, either to a tab that already exists or to a new one. Deactivate deletes
        ''' this tab whichever way it was obtained, and before that uses it to reach the
        ''' application's add-in list.
        ''' </summary>
        Private WithEvents oTab As Inventor.RibbonTab

        ''' <summary>
        ''' Builds the start-screen tab, panel and button. A tab that another BRASARO add-in
        ''' already made is reused rather than added again.
        ''' </summary>
        Public Sub Activate(ByVal addInSiteObject As Inventor.ApplicationAddInSite, _
                            ByVal firstTime As Boolean) Implements Inventor.ApplicationAddInServer.Activate

            'host application object.
            m_inventorApplication = addInSiteObject.Application

            'Local variables declared here
            Dim strVers As String = "2018"

            'CREATION OF RIBBON TAB INFORMATION
            Dim commandName1 As String = "BRASARO" & vbNewLine & strVers & " Training"
            ' Internal name here is "BRASAROPub2018Train". The label above shows "BRASARO"
            ' over "2018 Training".
            Dim internalName1 As String = "BRASAROPub" & strVers & "Train"
            ' The same client id is passed to the tab, the panel and the button, so all three are
            ' registered under one client.
            Dim ClientID = "{63D94880-0975-4FC8-BE9D-405B06E996BC}"
            Dim ToolTip1 As String = ""
            Dim Description1 As String = ""
            ' "ZeroDoc" is the ribbon Inventor shows when no document is open, so the button
            ' appears only there.
            Dim oZeroDocRibbon As Inventor.Ribbon = m_inventorApplication.UserInterfaceManager.Ribbons.Item("ZeroDoc")
            Dim stabname As String = ""

            ' When no tab matches, stabname ends up holding the last tab's name, so the test
            ' below passes only on a match. An existing tab is assumed to hold BRASAROPanel.
            For Each loTab As Inventor.RibbonTab In oZeroDocRibbon.RibbonTabs
                stabname = loTab.InternalName
                If stabname = "BRASAROTab" Then
                    Exit For
                End If
            Next

            If stabname = "BRASAROTab" Then
                ' Reusing the tab by internal name keeps two add-ins from each adding a tab with
                ' the same internal name.
                oTab = oZeroDocRibbon.RibbonTabs.Item("BRASAROTab")
                oPanel = oTab.RibbonPanels.Item("BRASAROPanel")
            Else
                oTab = oZeroDocRibbon.RibbonTabs.Add("BRASARO", "BRASAROTab", ClientID)
                oPanel = oTab.RibbonPanels.Add("BRASARO Publishing", "BRASAROPanel", ClientID)
            End If

            Dim ctrlDefs As Inventor.ControlDefinitions = m_inventorApplication.CommandManager.ControlDefinitions
            ' getImage returns Nothing if conversion fails, in which case the button is created
            ' with no icon.
            Dim ZIconSmall1 As stdole.IPictureDisp = getImage(My.Resources.Inv2018Icon)

            oButtonDefinition = ctrlDefs.AddButtonDefinition(commandName1, internalName1, _
            CommandTypesEnum.kNonShapeEditCmdType, ClientID, Description1, ToolTip1, _
            ZIconSmall1, ZIconSmall1)

            'create command control for the button definition
            oPanel.CommandControls.AddButton(oButtonDefinition, True, True)

        End Sub

        ''' <summary>
        ''' Pauses the other active BRASARO add-ins, removes this tab and button, then
        ''' reactivates only the ones it paused.
        ''' </summary>
        Public Sub Deactivate() Implements Inventor.ApplicationAddInServer.Deactivate

            Dim strVers As String = "2018"
            Dim addinLen As Integer = 20
            ' The array has indices 0 through 20. Filling starts at 1, so slot 0 stays empty and
            ' at most 20 add-ins can be tracked.
            Dim AddInArray(addinLen) As ApplicationAddIn
            Dim AddInCount As Integer = 0
            Dim AddInName As String = ""
            ' An add-in whose display name equals this string exactly is never paused or
            ' reactivated here.
            Dim tBRASAROName = "Inventor Training by BRASARO Publishing"

            ' The status file lives under the all-users data folder, e.g. ...\BRASARO
            ' Publishing\Addins\Inventor 2018\BRASAROStatus.txt.
            Dim PubTrainPath = AppData_Path() & "\BRASARO Publishing\Addins\Inventor " & strVers & "\"
            Dim BRASAROStatus As String = ""
            ' The folder is created first so that the WriteAllText calls below have somewhere to
            ' write.
            If System.IO.Directory.Exists(PubTrainPath) = False Then
                My.Computer.FileSystem.CreateDirectory(PubTrainPath)
            End If
            ' The file acts as a flag. A missing file counts as "True", so the very first pass
            ' goes ahead.
            If System.IO.File.Exists(PubTrainPath & "BRASAROStatus.txt") Then
                BRASAROStatus = My.Computer.FileSystem.ReadAllText(PubTrainPath & "BRASAROStatus.txt")
            Else
                BRASAROStatus = "True"
            End If
            If BRASAROStatus = "True" Then
                ' "False" is written before other add-ins are deactivated. Any Deactivate that
                ' reads this file during the pass therefore sees "False" and skips this whole
                ' block, and its AddInCount stays 0.
                My.Computer.FileSystem.WriteAllText(PubTrainPath & "BRASAROStatus.txt", "False", False)

                For Each itm As Inventor.ApplicationAddIn In oTab.Application.ApplicationAddIns
                    AddInName = itm.DisplayName
                    ' String.Contains is case-sensitive. Only add-ins that are active at this
                    ' moment are recorded, so an add-in that was already inactive is not switched
                    ' on later.
                    If AddInName.Contains("BRASARO") And Not AddInName = tBRASAROName Then
                        If itm.Activated = True Then
                            AddInCount = AddInCount + 1
                            AddInArray(AddInCount) = itm
                        End If
                    End If
                Next

                For ai = 1 To AddInCount
                    AddInName = AddInArray(ai).DisplayName
                    If Not AddInName = tBRASAROName Then
                        Try
                            ' Errors are ignored so that one failing add-in does not stop the
                            ' others from being paused.
                            AddInArray(ai).Deactivate()
                        Catch ex As Exception
                        End Try
                    End If
                Next

                ' Restoring "True" lets the next Deactivate run the pause step again.
                My.Computer.FileSystem.WriteAllText(PubTrainPath & "BRASAROStatus.txt", "True", False)
            End If

            ' Delete the ButtonDefinition object.
            oButtonDefinition.Delete()
            ' The COM reference is released only after Delete, while it is still valid.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oButtonDefinition)

            ' If any delete fails, the rest of this block is skipped, and the fields after the
            ' failing step stay set.
            Try
                oPanel.Delete()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPanel)
                oPanel = Nothing
                oTab.Delete()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oTab)
                oTab = Nothing
            Catch ex As Exception
            End Try
            ' From here on m_inventorApplication is Nothing. The add-ins are reached through
            ' AddInArray, which was filled earlier.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_inventorApplication)
            m_inventorApplication = Nothing

            ' This ends the cleanup of the reference to the 
            ' Inventor app object.  If this is the last reference
            ' to it the ref count drops to zero and Inventor.exe 
            ' can unload from memory.
            GC.WaitForPendingFinalizers()
            GC.Collect()

            ' Reactivation comes last, after this add-in's tab and button are gone. When the flag
            ' read "False", AddInCount is 0 and this loop does nothing.
            For ai = 1 To AddInCount
                AddInName = AddInArray(ai).DisplayName
                If Not AddInName = tBRASAROName Then
                    Try
                        AddInArray(ai).Activate()
                    Catch ex As Exception
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returning Nothing means the add-in offers no API object to other clients.
        ''' </summary>
        ReadOnly Property Automation() As Object Implements Inventor.ApplicationAddInServer.Automation
            'implementation not required
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Commands arrive through the OnExecute event instead, so this stays empty.
        ''' </summary>
        Public Sub ExecuteCommand(ByVal commandID As Integer) Implements Inventor.ApplicationAddInServer.ExecuteCommand
            'implementation not required
        End Sub

        ''' <summary>
        ''' Set in Activate at the same time as oTab. Deactivate deletes it before the tab.
        ''' </summary>
        Private WithEvents oPanel As Inventor.RibbonPanel

        ''' <summary>
        ''' Any conversion error is swallowed and Nothing is returned.
        ''' </summary>
        Private Function getImage(ByVal TheImage As System.Drawing.Image) As stdole.IPictureDisp
            Dim iconImage As stdole.IPictureDisp = Nothing
            Try
                iconImage = ConvertImage.Convert(TheImage)
            Catch ex As Exception

            End Try
            Return iconImage
        End Function

        Private Sub oButtonDefinition_OnExecute(ByVal Context As Inventor.NameValueMap) Handles oButtonDefinition.OnExecute
            Dim ApplicationName As String
            Dim strVers As String = "2018"
            ' GetProcessesByName takes the name without ".exe". If any instance is already
            ' running, the click does nothing and no second copy is started.
            Dim trainp() As Process = System.Diagnostics.Process.GetProcessesByName("TrainingInv" & strVers)

            If trainp.Length > 0 Then
                Exit Sub
            End If
            Dim PathTrain As String
            ' GetValue returns Nothing when the key or value is missing. In Visual Basic a Nothing
            ' string compares equal to "", so the not-installed message shows in that case too.
            PathTrain = My.Computer.Registry.GetValue(
                "HKEY_CURRENT_USER\Software\BRASARO Publishing\Inventor\Course Player\" & strVers,
                "InstallLocation",
                Nothing)

            ApplicationName = "TrainingInv" & strVers & ".exe"
            If PathTrain = "" Then
                MsgBox("BRASARO Publishing Training is not installed.")
            Else
                ' Disposing the Process object after Start frees only this handle; the launched
                ' program keeps running.
                Using SP As New System.Diagnostics.Process
                    SP.StartInfo.CreateNoWindow = True
                    ' FileName names the folder too: shell execute need not look for the executable
                    ' in WorkingDirectory, which is only where it runs.
                    SP.StartInfo.UseShellExecute = True
                    SP.StartInfo.WorkingDirectory = PathTrain
                    SP.StartInfo.FileName = System.IO.Path.Combine(PathTrain, ApplicationName)
                    SP.Start()
                End Using
            End If

        End Sub

        ''' <summary>
        ''' Ansi registry and shell entry points declared by their exact export names.
        ''' </summary>
        <DllImport("advapi32", EntryPoint:="RegOpenKeyExA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Private Shared Function RegOpenKeyEx(ByVal hKey As Long, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSubKey As String,
                                             ByVal ulOptions As Long, ByVal samDesired As Long, ByRef phkResult As Long) _
                                             As Long
        End Function

        <DllImport("advapi32", EntryPoint:="RegQueryValueExA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Private Shared Function RegQueryValueEx(ByVal hKey As Long,
                                                <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpValueName As String,
                                                ByVal lpReserved As Long, ByRef lpType As Long,
                                                <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpData As String,
                                                ByRef lpcbData As Long) _
                                                As Long
        End Function

        <DllImport("advapi32", EntryPoint:="RegCloseKey", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Private Shared Function RegCloseKey(ByVal hKey As Long) As Long
        End Function

        <DllImport("shell32.dll", EntryPoint:="ShellExecuteA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Private Shared Function ShellExecute(ByVal hWnd As Long,
                                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpOperation As String, _
                                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFile As String, _
                                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpParameters As String, _
                                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDirectory As String, _
                                             ByVal nShowCmd As Long) _
                                             As Long
        End Function

        ''' <summary>
        ''' Returns the all-users application data folder. The status file path is built from it, so
        ''' every user on the machine shares that file.
        ''' </summary>
        Function AppData_Path() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        End Function

    End Class
End Namespace
