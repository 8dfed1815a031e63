' Starts a Revit add-in session: it writes a daily journal and a debug file, works out the
' licensed user, loads the project list, builds the ribbon, and registers an updater, a dockable
' pane and document and UI event handlers. State passes through SharedVars: the session GUID,
' updater id, pane id, resource server, timer and flags set in OnStartup are read later by the
' event handlers and by OnShutdown. Order matters, because revitVer must be set before
' setupJournal writes it and before setupRibbon builds command class names. If no connection is
' found, OnStartup returns Succeeded early and none of the ribbon, pane, updater or handlers exist
' for that session. ExtEvent_getCurrentDocKN is an external event handler that rebuilds the shared
' current-document list.
Imports System.IO
Imports System.Security.AccessControl

Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices

Imports System.Windows.Forms
Imports System.Drawing



Imports System.Reflection


''' <summary>
''' Manual transaction mode means any model change made from this class has to open its own
''' Transaction.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)>
Public Class ExtApp : Implements IExternalApplication


    Dim frm As New frm_Main

    ''' <summary>
    ''' Filled only in ControlledApplication_ApplicationInitialized, so it is still empty while
    ''' OnStartup runs.
    ''' </summary>
    Private revitversionName As String

    'this function was created to help with inspections so we can quickly find a project
    'remotely
    Private Sub getMKProjectsXML()
        ' OnStartup wraps this call in a Try with an empty Catch, so a failure while loading the
        ' project list does not stop the add-in from starting.
        getProjectListFromNextGen(False)
    End Sub

    ''' <summary>
    ''' Deletes journals older than a week, then points SharedVars.journalFile at today's journal
    ''' and appends a session header to it; SharedVars.revitVer must be set before this runs, which
    ''' OnStartup does.
    ''' </summary>
    Private Sub setupJournal()


        'no folder lets make one
        If Not Directory.Exists($"{Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)}\MasterKey\Journals") Then
            Directory.CreateDirectory($"{Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)}\MasterKey\Journals")
        End If

        'Check no more than 7 old Journals
        'today
        Dim dayvalue As Integer = Date.Today.DayOfYear - 7

        ' The folder is created just above, so the enumeration below never meets a missing
        ' directory.
        Dim jourDir As New DirectoryInfo($"{Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)}\MasterKey\Journals")
        Dim removeList As New List(Of String)


        ' Deletion is left until after this loop, so files are only collected here.
        For Each Journalfile As FileInfo In jourDir.GetFiles

            'default file name is Journal_xyzxyzxyz.txt l8rs
            Dim fname As String = Path.GetFileName(Journalfile.FullName)
            ' Stripping the extension and prefix leaves the day number, so "Journal_45.txt"
            ' becomes "45".
            fname = fname.Replace(".txt", "")
            fname = fname.Replace("Journal_", "")

            ' Any file in the folder whose stripped name is not an integer makes Convert.ToInt32
            ' throw, and nothing in this method catches it.
            Dim fnum As Integer = Convert.ToInt32(fname)


            ' The name holds only the day of the year, so a journal from an earlier year is found
            ' by its last write instead.
            If fnum < dayvalue OrElse Journalfile.LastWriteTime < Date.Today.AddDays(-7) Then
                ' On day 100 dayvalue is 93, so Journal_90 is removed by name, while on day 3
                ' dayvalue is -4 and only the last-write test can remove anything.
                removeList.Add(Journalfile.FullName)
            End If

        Next


        'delete files that need to be deleted
        Try

            ' One Try wraps the whole loop, so the first file that cannot be deleted leaves the
            ' remaining old journals in place until a later start.
            For Each deljournal In removeList
                File.Delete(deljournal)

            Next
        Catch ex As Exception

        End Try



        ' The path matches the file opened below, for example Journal_32.txt on the first of
        ' February.
        SharedVars.journalFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MasterKey\Journals\Journal_" & Date.Today.DayOfYear.ToString & ".txt"

        ' Append mode means a second Revit start on the same day adds another header to the same
        ' file rather than replacing it.
        Dim journalSW As StreamWriter = New StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MasterKey\Journals\Journal_" & Date.Today.DayOfYear.ToString & ".txt", True)
        journalSW.WriteLine("Starting Revit " + SharedVars.revitVer)
        journalSW.WriteLine("=================================")
        journalSW.WriteLine("Masterkey version Number => " + [Assembly].GetExecutingAssembly().GetName().Version.ToString())
        journalSW.WriteLine("")
        journalSW.WriteLine("")
        journalSW.Close()



    End Sub

    ''' <summary>
    ''' Runs once Revit is fully initialized, which is where this class first wraps the database
    ''' Application in a UIApplication for later use by the document handlers.
    ''' </summary>
    Private Sub ControlledApplication_ApplicationInitialized(ByVal sender As Object, ByVal e As Autodesk.Revit.DB.Events.ApplicationInitializedEventArgs)



        Dim app As Autodesk.Revit.ApplicationServices.Application = TryCast(sender, Autodesk.Revit.ApplicationServices.Application)


        ' DocumentOpened reads this to find the dockable pane, and DocumentCreated replaces it
        ' with a fresh wrapper.
        SharedVars.formapp = New UIApplication(app)


        AddHandler SharedVars.formapp.DockableFrameFocusChanged, AddressOf Me.DockableFrameFocusChanged
        AddHandler SharedVars.formapp.DockableFrameVisibilityChanged, AddressOf Me.DockableFrameVisibilityChanged


        Try


            revitversionName = app.VersionName


            ' Both calls share one Try, so if the first throws the second is skipped and the user
            ' sees the message and stack trace in two boxes.
            createPDataSchema()
            createDataSchema()

        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox(ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Runs only when no user name is saved. It looks in the shared activation file for a line
    ''' whose first field matches the Windows login, ignoring case, or is "DefaultUser". A login
    ''' match wins over the default, a later matching line replaces an earlier one, and the settings
    ''' dialog opens when neither is found or the file is missing.
    ''' </summary>
    Private Sub checkRego()

        'check Rego first options so we set the correct seats.
        'so we move it to the top
        If My.Settings.sUserName = "" Then
            ' The reader is closed only on the normal path, after every line has been read.
            Dim users As StreamReader

            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Masterkey\activation.txt") Then
                users = New StreamReader(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Masterkey\activation.txt")

                Dim record As String
                Dim licensedUser As String = ""
                Dim defaultUser As String = ""
                While users.Peek() <> -1

                    record = users.ReadLine
                    Dim fields() As String = Split(record, "|")

                    If fields(0) = "DefaultUser" Then
                        defaultUser = record
                    ElseIf fields(0).ToLower = Environment.UserName.ToLower Then
                        licensedUser = record
                    End If

                End While

                users.Close()

                ' The saved credentials are filled before checkLic runs, so the check sees the
                ' user taken from the file.
                If licensedUser <> "" Then
                    SetenvironmentUser(licensedUser)
                    checkLic(1)
                ElseIf defaultUser <> "" Then
                    SetenvironmentUser(defaultUser)
                    checkLic(1)
                Else

                    Dim oldLkp As New frm_settings
                    oldLkp.ShowDialog()

                End If

            Else

                Dim oldLkp As New frm_settings
                oldLkp.ShowDialog()

            End If

        Else
            'check license
            checkLic(1)
        End If

    End Sub

    ''' <summary>
    ''' Takes one activation line split on "|", saves the second field as the user name and the
    ''' decrypted third field as the password, and saves the settings so the next start skips the
    ''' file. For example "login|mkuser|cipher" stores "mkuser"; a line with fewer than three fields
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Private Sub SetenvironmentUser(ByVal User As String)

        Dim plainText As String

        Dim fields() As String = Split(User, "|")

        'set the current user
        My.Settings.sUserName = fields(1)

        Dim eStr As EncryptStr
        eStr = New EncryptStr("MasterKey")
        ' The password is held encrypted in the file and decrypted with the same key string used
        ' to build EncryptStr.
        plainText = eStr.DecryptData(fields(2))

        My.Settings.sPassword = plainText
        My.Settings.Save()

    End Sub


    ''' <summary>
    ''' The steps keep a fixed order: journal, connection check, temp folder, debug file,
    ''' registration, project list, ribbon, updater, pane, resource server, handlers. Each later
    ''' step relies on the shared values set by the earlier ones.
    ''' </summary>
    Public Function OnStartup(ByVal uiApp As UIControlledApplication) As Result Implements IExternalApplication.OnStartup

        Dim masterKeyUpdater As KNParmUpdater

        ' A new GUID for each Revit session names its temp folder, so two Revit instances running
        ' at once never share one, and OnShutdown deletes only its own.
        Dim apnewGuid As Guid = Guid.NewGuid()
        SharedVars.RevitInstanceGUID = apnewGuid.ToString




        ' Set before setupJournal, whose header line includes this version.
        SharedVars.revitVer = uiApp.ControlledApplication.VersionNumber
        setupJournal()

        Logger("Start IsCOnnection Avaiable")
        ' Returning Succeeded rather than Failed keeps Revit running without the add-in's
        ' features; OnShutdown is still called and copes with the missing temp folder.
        If IsConnectionAvailable() = False Then
            Return Result.Succeeded
        End If
        Logger("IsCOnnection Avaiable = True")

        'needs to be called here to activate for new opened projects
        'in the same Revit session
        '(I'm pretty sure this is the first of the application events so keep it first)
        'I think it waits for document opening to happen before setting up update triggers and so forth

        AddHandler uiApp.ControlledApplication.ApplicationInitialized, AddressOf Me.ControlledApplication_ApplicationInitialized


        'set up the temp folder for file manager
        Dim tempFolder = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID

        ' CreateDirectory also builds the parent temp subfolder when it does not yet exist.
        If Not Directory.Exists(tempFolder) Then
            Directory.CreateDirectory(tempFolder)
        End If


        createVerInfo(uiApp.ControlledApplication)


        'Try to clear revit timeout lock file
        'MK17 fix
        Try
            ' Removing the debug file here makes the append below start a fresh file each session.
            ' On a first run the folder does not exist yet, the delete throws
            ' DirectoryNotFoundException, and the Catch absorbs it.
            System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\mKEY\MKNdebug.txt")
        Catch ex As Exception
            'hide it
        End Try

        If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\mKEY") Then
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\mKEY")
        End If

        ' Runs before setupRibbon, which tests the saved user name and password that this call may
        ' fill in.
        checkRego()

        'setup debug file
        SharedVars.debugSW = New StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\mKEY\MKNdebug.txt", True)
        ' Header written to the debug file: time of day, assembly version and location, closed at
        ' once so the file is not held open for the session.
        SharedVars.debugSW.WriteLine(My.Computer.Clock.LocalTime.TimeOfDay.ToString)
        SharedVars.debugSW.WriteLine("==============================================")
        SharedVars.debugSW.WriteLine()
        SharedVars.debugSW.WriteLine([Assembly].GetExecutingAssembly().GetName().Version.ToString() & " - MK2016")
        SharedVars.debugSW.WriteLine()
        SharedVars.debugSW.WriteLine([Assembly].GetExecutingAssembly().Location)
        SharedVars.debugSW.WriteLine("==============================================")
        SharedVars.debugSW.WriteLine()
        SharedVars.debugSW.Close()

        'try getting projects from cache file it sets up master project list


        'try a get project
        Try
            Logger("Start GetXML Projects")
            ' The empty Catch lets startup carry on to the ribbon even when the project list
            ' cannot be read.
            getMKProjectsXML()
            Logger("Finished GetXML Projects")
        Catch ex As Exception

        End Try



        'write ribbon code
        Logger("Setting Up Ribbon")
        ' setupRibbon sets revitVer again and calls checkLic when credentials exist, so licensing
        ' is checked after checkRego has run.
        setupRibbon(uiApp)
        Logger("Finished Setting Up Ribbon")


        SharedVars.sharedUIApp = uiApp


        'write updater code
        Logger("Setting up Updaters")
        setupUpdater.setUpUpdater()

        'begin KN_Update  
        masterKeyUpdater = New KNParmUpdater()
        ' The updater id is kept in SharedVars so code elsewhere can reach the same registered
        ' updater.
        SharedVars.updaterId = masterKeyUpdater.GetUpdaterId()

        ' Registration and triggers happen only when this id is not yet registered; being optional
        ' lets documents touched by the updater open without a warning when the add-in is not
        ' loaded.
        If Not UpdaterRegistry.IsUpdaterRegistered(SharedVars.updaterId) Then
            UpdaterRegistry.RegisterUpdater(masterKeyUpdater, True)
            UpdaterRegistry.SetIsUpdaterOptional(SharedVars.updaterId, True)
            setUpdaterTriggers()
        End If
        'end kn_update


        'setup Dockable Panes here
        Dim mkd_NewUI As New frm_NewUIWPF

        ' The pane id comes from a fixed GUID string, so Revit sees the same pane every session
        ' and can restore its docked state.
        Dim panelID As New Guid(SharedVars.SharedGUID)

        SharedVars.docPaneID = New DockablePaneId(panelID)

        ' Revit accepts dockable pane registration only during startup, which is why it is done
        ' here rather than when a document opens.
        uiApp.RegisterDockablePane(SharedVars.docPaneID, "MasterKey", mkd_NewUI)

        ' the external resource service holds all the references (relative file paths) to external resources
        ' it lets the Revit server host the content of the generic data model on behalf of different 
        ' servers sending information in other native formats (FBX, DWG, SAT, etc.)
        ' (it would simply work like a hub of links that can be resolved by programs when it comes to exchange data).
        Dim externalResourceService As Autodesk.Revit.DB.ExternalService.ExternalService = Autodesk.Revit.DB.ExternalService.ExternalServiceRegistry.GetService(Autodesk.Revit.DB.ExternalService.ExternalServices.BuiltInExternalServices.ExternalResourceService)
        If externalResourceService Is Nothing Then
            ' At this point the ribbon, updater and pane are already registered, so returning
            ' Failed does not undo them.
            Return Autodesk.Revit.UI.Result.Failed
        End If


        'create the Server and add to the services provided by the application
        'to be launched in conjonction with command once hten command is invoked
        SharedVars.mkServer = New ExtKNServer

        ''''''''Handlers

        Logger("Finshed setting up Updaters")

        Logger("Setting up Handlers")

        ' Opening and Opened work as a pair: the first removes mkServer from the external resource
        ' service while a model loads, the second adds it back.
        AddHandler uiApp.ControlledApplication.DocumentOpening, AddressOf Application_DocumentOpening
        AddHandler uiApp.ControlledApplication.DocumentOpened, AddressOf Application_DocumentOpened
        AddHandler uiApp.ControlledApplication.DocumentCreated, AddressOf Application_DocumentCreated

        AddHandler uiApp.ControlledApplication.DocumentSaved, AddressOf Application_DocumentSaved

        'easier to test for logging
        AddHandler uiApp.ViewActivated, AddressOf ViewActivated
        AddHandler uiApp.DialogBoxShowing, AddressOf AppDialogShowing


        Logger("Finshed Setting up Handlers")

        'timer to prevent updates flenzing the inspecting qc process
        'use to lock sync update and refresh in sharedEvents/shared code
        Dim myTimer As New System.Timers.Timer
        ' 100 ms interval; the timer is created stopped and is only started by ViewActivated when
        ' the user switches to a different document.
        myTimer.Interval = 100
        SharedVars.SharedTimer = myTimer


        Logger("Finshed loading Masterkey")
        Return Result.Succeeded
    End Function

    ''' <summary>
    ''' Answers two Revit dialogs automatically, matched by id prefix. Each has its own Try, so a
    ''' failed override on the first does not prevent the second. OverrideResult reports whether
    ''' Revit accepted the answer, and that result is logged.
    ''' </summary>
    Private Sub AppDialogShowing(ByVal sender As Object, ByVal args As Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs)

        Logger("Dialog Showing -> " + args.DialogId.ToString + "  |  ")

        Try
            If args.DialogId.StartsWith("TaskDialog_External_Resource_Missing_Addins") Then
                Dim result As Boolean = args.OverrideResult(TaskDialogResult.Ok)
                Logger("Dialog was closed => " + result.ToString)
            End If

        Catch ex As Exception
            Logger("Dialog closing failed")
            Logger(ex.Message)
        End Try

        Try
            If args.DialogId.StartsWith("TaskDialog_Update_Resource") Then
                Dim result As Boolean = args.OverrideResult(TaskDialogResult.CommandLink1)
                Logger("Dialog TaskDialog_Update_Resource was closed => " + result.ToString)

            End If

        Catch ex As Exception
            Logger("Dialog closing failed")
            Logger(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only sets a flag that other code reads after a sync.
    ''' </summary>
    Public Function Application_DocumentSyncedWithCentral(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentSynchronizedWithCentralEventArgs)

        'a command is run on after save it should pick up changes
        SharedVars.syncedWithCentral = True

    End Function

    Public Function Application_DocumentPrinting(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentPrintingEventArgs)
        Logger("Doc Printing")

    End Function

    Public Function Application_DocumentPrinted(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentPrintedEventArgs)
        Logger("Doc Printed")
    End Function


    Public Sub DockableFrameFocusChanged(ByVal sender As Object, ByVal args As Autodesk.Revit.UI.Events.DockableFrameFocusChangedEventArgs)

    End Sub

    Public Function DockableFrameVisibilityChanged(ByVal sender As Object, ByVal args As Autodesk.Revit.UI.Events.DockableFrameVisibilityChangedEventArgs)

    End Function


    ''' <summary>
    ''' Stores the active document, and starts the timer and asks for a refresh only when the new
    ''' view belongs to a document with a different path. If PreviousActiveView is Nothing, the
    ''' comparison throws after formdoc is already set, and the empty Catch ends the handler without
    ''' starting the timer. Two unsaved documents both have an empty path, so switching between them
    ''' does not trigger a refresh.
    ''' </summary>
    Public Function ViewActivated(ByVal sender As Object, ByVal args As Autodesk.Revit.UI.Events.ViewActivatedEventArgs)
        Try

            SharedVars.formdoc = args.CurrentActiveView.Document

            If args.CurrentActiveView.Document.PathName <> args.PreviousActiveView.Document.PathName Then
                'used for inspection
                SharedVars.SharedTimer.Start()
                SharedVars.sharedRefresh = True

            End If


        Catch ex As Exception
        End Try
    End Function

    Public Function OnShutdown(ByVal uiApp As UIControlledApplication) As Result Implements Autodesk.Revit.UI.IExternalApplication.OnShutdown


        Try
            killSuppressProcess()
            ' A GUID string holds no spaces, so the Replace leaves the path the same as the one
            ' built in OnStartup.
            Dim tempFolder As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID.Replace(" ", "*")

            ' A start that found no connection never created the folder. If the delete throws,
            ' the closing debug lines are skipped and Failed is returned.
            If Directory.Exists(tempFolder) Then System.IO.Directory.Delete(tempFolder, True)
            ' Reopens the debug file in append mode to add a closing entry below the startup
            ' header.
            SharedVars.debugSW = New StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\mKEY\MKNdebug.txt", True)
            SharedVars.debugSW.WriteLine(My.Computer.Clock.LocalTime.TimeOfDay.ToString)
            SharedVars.debugSW.WriteLine("==============================================")
            SharedVars.debugSW.WriteLine()
            SharedVars.debugSW.WriteLine("Revit Session Closed")
            SharedVars.debugSW.WriteLine("==============================================")
            SharedVars.debugSW.Close()

            Return Result.Succeeded

        Catch ex As Exception

            Return Result.Failed

        End Try

    End Function


    ''' <summary>
    ''' The return values go nowhere, since Revit invokes the handler as a Sub, so the Failed result
    ''' below only ends the method early.
    ''' </summary>
    Public Function Application_DocumentOpening(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentOpeningEventArgs)

        SharedVars.DocOpening = True


        Try
            Dim externalResourceService As Autodesk.Revit.DB.ExternalService.ExternalService = Autodesk.Revit.DB.ExternalService.ExternalServiceRegistry.GetService(Autodesk.Revit.DB.ExternalService.ExternalServices.BuiltInExternalServices.ExternalResourceService)
            If externalResourceService Is Nothing Then
                Return Autodesk.Revit.DB.ExternalDBApplicationResult.Failed
            End If

            'disable the external resource so it does not interfere with users
            ' while model is loading
            externalResourceService.RemoveServer(SharedVars.mkServer.GetServerId)

        Catch ex As Exception

        End Try

        ' Set even when removing the server failed, because the Catch above swallows that error.
        SharedVars.isDocOpening = True

    End Function

    ''' <summary>
    ''' Adds the resource server back once loading ends, then hides the pane when the user has no
    ''' saved credentials. A failure of AddServer is logged and the pane check still runs.
    ''' </summary>
    Public Function Application_DocumentOpened(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentOpenedEventArgs)

        Try

            Logger("Doc Opened => " + args.Document.PathName)


            Try

                Dim externalResourceService = Autodesk.Revit.DB.ExternalService.ExternalServiceRegistry.GetService(Autodesk.Revit.DB.ExternalService.ExternalServices.BuiltInExternalServices.ExternalResourceService)
                If externalResourceService Is Nothing Then
                    Return Autodesk.Revit.DB.ExternalDBApplicationResult.Failed
                End If
                'add the server and the link between server and command back to the Revit environment

                externalResourceService.AddServer(SharedVars.mkServer)

            Catch ex As Exception
                Logger(ex.Message + vbCrLf + ex.StackTrace)
            End Try

            ' With Or both settings are read, and an empty value in either one hides the pane.
            If My.Settings.sUserName = "" Or My.Settings.sPassword = "" Then
                Dim dockPanel As Autodesk.Revit.UI.DockablePane = SharedVars.formapp.GetDockablePane(SharedVars.docPaneID)
                dockPanel.Hide()
            End If


            Return Autodesk.Revit.UI.Result.Succeeded

        Catch ex As Exception

            Logger(ex.Message + vbCrLf + ex.StackTrace)
            Return Autodesk.Revit.UI.Result.Succeeded
        End Try
    End Function

    ''' <summary>
    ''' A save resets the shared flag that marks the document as changed.
    ''' </summary>
    Public Function Application_DocumentSaved(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentSavedEventArgs)
        SharedVars.docNeedsSaved = False
    End Function


    ''' <summary>
    ''' Wraps the sender in a new UIApplication, just as at initialization, so the pane lookup below
    ''' works for new documents too.
    ''' </summary>
    Public Function Application_DocumentCreated(ByVal sender As Object, ByVal args As Autodesk.Revit.DB.Events.DocumentCreatedEventArgs)
        Try


            Dim app As Autodesk.Revit.ApplicationServices.Application = TryCast(sender, Autodesk.Revit.ApplicationServices.Application)


            SharedVars.formapp = New UIApplication(app)


            If My.Settings.sUserName = "" Or My.Settings.sPassword = "" Then
                Dim dockPanel As Autodesk.Revit.UI.DockablePane = SharedVars.formapp.GetDockablePane(SharedVars.docPaneID)
                dockPanel.Hide()
            End If


            Return Result.Succeeded

        Catch ex As Exception

            Return Result.Failed

        End Try

    End Function

    ''' <summary>
    ''' Builds one ribbon panel with two buttons. Each command class name is built from the Revit
    ''' version, so with revitVer "2022" the first button runs MasterKeyver2_2022.ExtCmd_Show, and
    ''' that name has to match the namespace of the compiled assembly.
    ''' </summary>
    Private Sub setupRibbon(ByVal uiApp As UIControlledApplication)

        Dim thisAssemblyPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        SharedVars.revitVer = uiApp.ControlledApplication.VersionNumber


        ' With no saved credentials the session is marked registered without a licence check;
        ' otherwise checkLic decides.
        If My.Settings.sUserName = "" Or My.Settings.sPassword = "" Then
            SharedVars.Registered = True
        Else
            checkLic(1)

        End If


        Dim ribbonPanel As RibbonPanel = uiApp.CreateRibbonPanel("MasterKey")

        Dim pushButtonData As New PushButtonData("MasterKey", "MasterKey", thisAssemblyPath, "MasterKeyver2_" + SharedVars.revitVer + ".ExtCmd_Show")

        Dim pushButton As PushButton = CType(ribbonPanel.AddItem(pushButtonData), PushButton)

        ' Embedded resource names are namespace plus file name, so they also depend on revitVer
        ' matching the assembly's namespace.
        pushButton.LargeImage = BmpImageSource("MasterKeyver2_" + SharedVars.revitVer + ".MasterKey-IconL.png")
        pushButton.Image = BmpImageSource("MasterKeyver2_" + SharedVars.revitVer + ".MasterKey-IconS.png")
        pushButton.ToolTip = "Show/Hide MasterKey"



        Dim pushButtonDataDir As New PushButtonData("Settings", "Settings", thisAssemblyPath, "MasterKeyver2_" + SharedVars.revitVer + ".settings")

        Dim pushButtonDir As PushButton = CType(ribbonPanel.AddItem(pushButtonDataDir), PushButton)

        pushButtonDir.LargeImage = BmpImageSource("MasterKeyver2_" + SharedVars.revitVer + ".settings.png")
        pushButtonDir.ToolTip = "Settings Dialoge"


    End Sub
    ''' <summary>
    ''' Reads an embedded PNG from this assembly and returns its first frame. A wrong resource name
    ''' makes GetManifestResourceStream return Nothing, and the decoder constructor then throws
    ''' ArgumentNullException.
    ''' </summary>
    Private Function BmpImageSource(ByVal embeddedPath As String) As System.Windows.Media.ImageSource

        Dim img As Stream = Me.GetType().Assembly.GetManifestResourceStream(embeddedPath)
        Dim decoder As New System.Windows.Media.Imaging.PngBitmapDecoder(img, System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat, System.Windows.Media.Imaging.BitmapCacheOption.Default)

        Return decoder.Frames(0)

    End Function

End Class

''' <summary>
''' Revit calls Execute in an API context when the matching ExternalEvent is raised, which is where
''' reading the current document is allowed.
''' </summary>
Public Class ExtEvent_getCurrentDocKN : Implements Autodesk.Revit.UI.IExternalEventHandler
    Public Sub Execute(ByVal app As Autodesk.Revit.UI.UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute
        'Clear the list
        SharedVars.kn_CurrentDoc.Clear()

        'Run the thing to create the list oooo exciting
        SharedVars.kn_CurrentDoc = SharedCode.get_KN_CurrentDoc()
        ' Clear empties the old list object before the new one replaces it, so any code still
        ' holding the old reference sees it empty; SharedBol is reset so callers know the rebuild
        ' is done.
        SharedVars.SharedBol = False 'Make sure it doesn't do it again!

    End Sub

    ''' <summary>
    ''' No value is assigned, so the name returned to Revit is Nothing.
    ''' </summary>
    Public Function GetName() As String Implements IExternalEventHandler.GetName

    End Function

End Class
