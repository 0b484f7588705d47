' Stand-in for the host program's part in loading an add-in (the CAD host can't be had here).
' Usage: Inventor.exe path\to\AddIn.addin [name of another activated add-in ...]
' Reads the manifest, activates the add-in and prints the ZeroDoc ribbon. Each line of standard
' input then clicks the button of that internal name; "unload", or the end of the input,
' deactivates the add-in and prints the ribbon and the add-ins.
Module Host

    Sub Main(args As String())
        Dim manifest = XElement.Load(args(0))
        Dim app As New Application
        app.ApplicationAddIns.Add(New ApplicationAddIn With {.DisplayName = manifest.Element("DisplayName").Value, .Activated = True})
        For Each name In args.Skip(1)
            app.ApplicationAddIns.Add(New ApplicationAddIn With {.DisplayName = name, .Activated = True})
        Next

        Dim folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(0)))
        Dim addIn = Reflection.Assembly.LoadFrom(IO.Path.Combine(folder, manifest.Element("Assembly").Value))
        Dim classId As New Guid(manifest.Element("ClassId").Value)
        Dim server As ApplicationAddInServer = Activator.CreateInstance(addIn.GetTypes().First(Function(t) t.GUID = classId))
        server.Activate(New ApplicationAddInSite With {.Application = app}, True)
        PrintRibbon(app)

        Dim line = Console.ReadLine()
        Do Until line Is Nothing OrElse line = "unload"
            Dim button = app.CommandManager.ControlDefinitions.Item(line)
            If button Is Nothing Then
                Console.WriteLine("No button named " & line & ".")
            Else
                button.Execute()
            End If
            line = Console.ReadLine()
        Loop

        Try
            server.Deactivate()
        Catch ex As Exception
            Console.WriteLine("The add-in failed while unloading: " & ex.GetType().FullName & ": " & ex.Message)
        End Try
        PrintRibbon(app)
        For Each other In app.ApplicationAddIns
            Console.WriteLine("Add-in " & other.DisplayName & ": " & If(other.Activated, "activated", "not activated"))
        Next
    End Sub

    Sub PrintRibbon(app As Application)
        Console.WriteLine("Ribbon ZeroDoc")
        For Each ribbonTab In app.UserInterfaceManager.Ribbons.Item("ZeroDoc").RibbonTabs
            Console.WriteLine("  Tab " & ribbonTab.DisplayName & " (" & ribbonTab.InternalName & ")")
            For Each panel In ribbonTab.RibbonPanels
                Console.WriteLine("    Panel " & panel.DisplayName & " (" & panel.InternalName & ")")
                For Each button In panel.CommandControls
                    Console.WriteLine("      Button " & button.DisplayName.Replace(vbNewLine, " / ") & " (" & button.InternalName & ")")
                Next
            Next
        Next
    End Sub

End Module
