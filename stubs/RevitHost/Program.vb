' Stands in for the host program (Autodesk Revit) in its part for the add-in, and no more: it reads the add-in
' manifests beside it, starts each add-in application, opens a model file of the Revit stand-in's format, runs a
' command as a ribbon button press does, and shuts the add-ins down.
' Start: RevitHost.exe <model file> [<command class name, e.g. MasterKeyver2_2021.settings>]
Imports System.Reflection
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: RevitHost.exe <model file> [<command class name>]")
            Return 1
        End If
        System.Windows.Forms.Application.EnableVisualStyles()
        Dim ctrl As New ControlledApplication()
        Dim uiCtrl As New UIControlledApplication(ctrl)
        Dim uiApp As New UIApplication(ctrl.Application)
        Dim started As New List(Of IExternalApplication)
        Dim assemblies As New List(Of [Assembly])

        ' 1. the add-in manifests in the host's folder: load each assembly, create each application, OnStartup
        For Each manifest In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.addin")
            For Each addin In XDocument.Load(manifest).Root.Elements("AddIn")
                Dim className As String = addin.Element("FullClassName").Value
                Dim asm As [Assembly] = [Assembly].LoadFrom(Path.Combine(Path.GetDirectoryName(manifest), addin.Element("Assembly").Value))
                If Not assemblies.Contains(asm) Then assemblies.Add(asm)
                If addin.Attribute("Type").Value <> "Application" Then Continue For
                Try
                    Dim app = CType(Activator.CreateInstance(asm.GetType(className, True)), IExternalApplication)
                    Console.WriteLine("1. " & className & ".OnStartup: " & app.OnStartup(uiCtrl).ToString())
                    started.Add(app)
                Catch ex As Exception
                    ReportFailure("1. " & className & " could not be started", ex)
                End Try
            Next
        Next
        ctrl.RaiseApplicationInitialized()
        Console.WriteLine("1. application initialized raised")

        ' 2. open the model: DocumentOpening, DocumentOpened, then its view is activated
        Dim doc As Document = ctrl.OpenDocument(args(0))
        uiApp.RaiseViewActivated(doc.ActiveView, Nothing)
        Console.WriteLine("2. opened " & doc.PathName & " (document opened and view activated raised)")

        ' 3. the command named on the command line, as a ribbon button press runs it
        If args.Length > 1 Then
            Dim cmdType As Type = FindCommand(args(1), uiCtrl, assemblies)
            If cmdType Is Nothing Then
                Console.WriteLine("3. no command " & args(1) & " in the add-ins")
            Else
                Dim message As String = ""
                Dim cmd = CType(Activator.CreateInstance(cmdType), IExternalCommand)
                Console.WriteLine("3. " & cmdType.FullName & ".Execute: " & cmd.Execute(New ExternalCommandData(uiApp), message, New ElementSet).ToString() & " " & message)
                ExternalEvent.RunPending(uiApp)
            End If
        End If

        ' 4. the host closes
        For Each app In started
            Console.WriteLine("4. " & app.GetType().FullName & ".OnShutdown: " & app.OnShutdown(uiCtrl).ToString())
        Next
        If started.Count = 0 Then Console.WriteLine("4. no add-in application was started, so none is shut down")
        Return 0
    End Function

    ''' <summary>A ribbon button's class (by button name or class name), else a class of a loaded add-in assembly.</summary>
    Function FindCommand(name As String, uiCtrl As UIControlledApplication, assemblies As List(Of [Assembly])) As Type
        For Each panel In uiCtrl.GetRibbonPanels()
            For Each button As PushButton In panel.GetItems()
                If button.Name = name OrElse button.ClassName = name Then Return [Assembly].LoadFrom(button.AssemblyName).GetType(button.ClassName, True)
            Next
        Next
        Return assemblies.Select(Function(a) a.GetType(name)).FirstOrDefault(Function(t) t IsNot Nothing)
    End Function

    ''' <summary>Says in plain words what could not load and why, from the innermost exception.</summary>
    Sub ReportFailure(what As String, ex As Exception)
        While ex.InnerException IsNot Nothing
            ex = ex.InnerException
        End While
        Console.WriteLine(what & ": " & ex.GetType().FullName & ": " & ex.Message)
        Dim missing As String = ""
        If TypeOf ex Is FileNotFoundException Then missing = CType(ex, FileNotFoundException).FileName
        If TypeOf ex Is TypeLoadException Then missing = CType(ex, TypeLoadException).TypeName & " " & ex.Message
        For Each wpf In {"PresentationFramework", "PresentationCore", "WindowsBase", "System.Xaml"}
            If missing.Contains(wpf) OrElse ex.Message.Contains(wpf) Then
                Console.WriteLine("   " & wpf & " is part of WPF, which does not exist under Mono: the add-in's start cannot run here; the host goes on without it.")
                Exit For
            End If
        Next
    End Sub

End Module
