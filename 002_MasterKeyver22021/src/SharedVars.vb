' Holds process-wide state for the add-in in a VB Module, so every member is implicitly Shared and
' other code can reach it without qualification, as KNParmUpdater does with ManRefresh. Each value
' lives in a private or public v-prefixed field and is exposed through a Public Property with a
' plain get and set. None of these adds validation, locking or change notification. Lists and the
' DataTable are created when the module initialises. Revit documents, UI objects, external events
' and tree nodes stay Nothing until other code assigns them.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Timers
Imports System.Data
Imports Autodesk.Internal.InfoCenter
Imports System.IO
Imports System.Diagnostics

Module SharedVars

    Private vformapp As UIApplication
    Private vjournalFile As String
    Private vScreenDPI As Double
    ''' <summary>
    ''' Nothing is already the default for a reference type, so the explicit initialiser changes
    ''' nothing. Readers must still check for Nothing before using the process.
    ''' </summary>
    Private vkillProcess As Process = Nothing
    Private vmkServer As IExternalResourceServer
    Private vdebugSW As StreamWriter
    ''' <summary>
    ''' Because the lists are created here, readers get an empty list rather than Nothing before
    ''' anything is assigned. A property setter replaces the whole reference, so code still holding
    ''' the old list keeps seeing the old contents.
    ''' </summary>
    Private vRevitMKElements As New List(Of cl_ExistingRevitElements)
    Private vUnrelatedKNElements As New List(Of cl_ExistingUnrelatedKNRevitElements)
    Private vLst_DocUsers As New List(Of cl_DocUsers)
    Private vNxtGenListofProjects As New List(Of cl_Projects)
    Private vkn_CurrentDoc As New List(Of cl_kn_CurrentDoc)
    Private vkn_NextGenDoc As New List(Of cl_kn_NextGenDoc)
    ''' <summary>
    ''' These Revit-side references start as Nothing and are only stored here. The module never
    ''' opens, closes or checks their validity.
    ''' </summary>
    Private vdisabledDoc As Document
    ''' <summary>
    ''' These string fields start as empty strings rather than Nothing, so member calls such as
    ''' Length work on them before anything is assigned.
    ''' </summary>
    Private vmk_UserGUID As String = ""
    Private vRevitInstanceGUID As String = ""
    Private vmk_ServerSideDataUpdated As String = ""
    Private vmk_LocalSideDataUpdated As String = ""
    ''' <summary>
    ''' Dropped-node state is written and read only through the properties below. Each node
    ''' reference is independent, so clearing one does not clear the others.
    ''' </summary>
    Private vSharedDroppedNode As DevComponents.AdvTree.Node = Nothing
    Private vSharedDroppedPNode As DevComponents.AdvTree.Node = Nothing
    ''' <summary>
    ''' Unlike its neighbours, this string starts as Nothing. VB's = operator treats Nothing and ""
    ''' as equal, but member calls on it throw until it is assigned.
    ''' </summary>
    Private vSharedDroppedKeyValue As String = Nothing
    Private vdisabledDocName As String = ""
    Private vSharedTimer As System.Timers.Timer
    ''' <summary>
    ''' For IntPtr, Nothing means IntPtr.Zero, so the handle reads as zero until set.
    ''' </summary>
    Private vWindowHwnd As IntPtr = Nothing
    Private vrollBackTrans As Transaction
    Private vclausestoBeUpdated As New List(Of String)
    ''' <summary>
    ''' For Integer, Nothing is 0, so both sizes read as 0 until assigned.
    ''' </summary>
    Private vWPFWidth As Integer = Nothing
    Private vWPFHeight As Integer = Nothing
    ''' <summary>
    ''' The table is created with no columns or rows. Whatever fills it must define the schema
    ''' first.
    ''' </summary>
    Private vupdateReportDT As New DataTable
    Private vSharedDroppedGUIDValue As String = ""
    Private vSharedDroppedWS_GUIDValue As String = ""
    Private vsharedUIApp As Autodesk.Revit.UI.UIControlledApplication
    ''' <summary>
    ''' This field starts with a preset non-empty value rather than empty, so readers get that value
    ''' until something assigns revitVer.
    ''' </summary>
    Private vrevitVer As String = "2017"
    Private vsharedDataFramework As Autodesk.Revit.UI.DockablePaneProviderData

    ''' <summary>
    ''' These backing fields are Public, unlike most others, so code can bypass the matching
    ''' properties and write the same storage directly. Both routes always see the same value.
    ''' </summary>
    Public vfrm_Ini As Boolean = False
    Public vNewReconcileClicked As Boolean = False
    Public vDocOpening As Boolean = False
    Public vinternetConnectionAvaiable As Boolean = True
    Public vinternetConnectionDialogClicked As Boolean = True
    Private vmanRefreshBtnClick As Boolean = False
    Public vsyncedWithCentral As Boolean = False
    Public vProcessedUpdaterOnce As Boolean = False
    Public vsuppressKill As Boolean = False
    ''' <summary>
    ''' KNParmUpdater.Execute reads this through the ManRefresh property. While it is True, that
    ''' updater skips every modified element.
    ''' </summary>
    Private vManRefresh As Boolean = False
    Private visDocOpening As Boolean = False
    ''' <summary>
    ''' This flag starts True, unlike most flags here.
    ''' </summary>
    Private visRevitIdol As Boolean = True
    Private vdisabledFix As Boolean = False
    Private vtimer_attempts As Integer
    Private vErrorCode As Integer
    Public vSearching As Boolean = False
    ''' <summary>
    ''' This flag and the two internet flags above start True, so they read as set until code clears
    ''' them.
    ''' </summary>
    Public vwasReloadSucessfull As Boolean = True
    Private vformdoc As Document
    Public vSharedBol As Boolean = False
    Public vdbLocation As String = ""
    Private vSharedPracaticeGUID As String = ""
    Private vSharedPracaticeName As String = ""
    Private vdocPaneID As DockablePaneId
    ''' <summary>
    ''' This field holds a preset braced GUID string from startup. The property setter can overwrite
    ''' it at any time.
    ''' </summary>
    Private vSharedGUID As String = "{e2b3b00b-29fc-426e-99b8-5332755f724c}"
    ''' <summary>
    ''' This UpdaterId is separate from the shared m_updaterId in KNParmUpdater. Assigning it does
    ''' not change what that class's GetUpdaterId returns.
    ''' </summary>
    Private vupdaterId As UpdaterId
    Private vupdaterRunning As Boolean = True
    Private vDragDropRunning As Boolean = False
    Private vdocKNPathLoc As String = ""
    Private vdocKNTime As String = ""
    ''' <summary>
    ''' The field is Integer, and Nothing gives it 0. The counter property below exposes it as a
    ''' String.
    ''' </summary>
    Public vcounter As Integer = Nothing
    Private vfailedGUID As String = ""
    Private vnotificationDiaShowing As Boolean = False
    Private vtxtFormat As Integer = Nothing
    Private vDocStateIni As Boolean = False
    Private vKNFileOutOfDate As Boolean = False
    Private vPos As System.Drawing.Point
    Private viniKNFileSHown As Boolean = False
    Private vRegistered As Boolean = False
    ''' <summary>
    ''' This flag starts True.
    ''' </summary>
    Private vDortedex As Boolean = True
    Private vnewKNSet As Boolean = False
    ''' <summary>
    ''' An unassigned Date defaults to the smallest Date value. Any comparison made before the first
    ''' assignment compares against that minimum.
    ''' </summary>
    Private vNotificationTime As Date
    Private vExEvent As ExternalEvent
    Private vhandler As ExtEvent
    Private vExEventPlaceKeynote As ExternalEvent
    Private vhandlerPlaceKeynote As ExtEventPlaceKeynote
    Private vdroppedNode As DevComponents.AdvTree.Node
    Private vri As ResultItem
    Private vfoundDocNode As DevComponents.AdvTree.Node = Nothing
    ''' <summary>
    ''' Unlike the lists above, this list is not created here. It stays Nothing until the exclusions
    ''' setter runs, so callers must check for Nothing before enumerating it.
    ''' </summary>
    Private vexclusions As IList(Of String)
    Private vsharedFrm As System.Windows.Forms.Form
    Private vsharedRefresh As Boolean = False
    Private vdocNeedsSaved As Boolean = False
    Private vbakKNPath As String = ""

    ''' <summary>
    ''' Each getter assigns to the property's own name instead of using Return. VB returns that
    ''' implicit variable at End Get, so the result is the same as returning the field.
    ''' </summary>
    Public Property formapp As UIApplication
        Get
            formapp = vformapp
        End Get
        Set(value As UIApplication)
            vformapp = value
        End Set
    End Property
    Public Property journalFile As String
        Get
            journalFile = vjournalFile
        End Get
        Set(value As String)
            vjournalFile = value
        End Set
    End Property
    Public Property ScreenDPI As Double
        Get
            ScreenDPI = vScreenDPI
        End Get
        Set(value As Double)
            vScreenDPI = value
        End Set
    End Property
    ''' <summary>
    ''' The setter only swaps the reference. Nothing in the module ends or disposes the process that
    ''' was held before.
    ''' </summary>
    Public Property killProcess As Process
        Get
            killProcess = vkillProcess
        End Get
        Set(value As Process)
            vkillProcess = value
        End Set
    End Property
    Public Property mkServer As IExternalResourceServer
        Get
            mkServer = vmkServer
        End Get
        Set(value As IExternalResourceServer)
            vmkServer = value
        End Set
    End Property
    ''' <summary>
    ''' Replacing the writer through this setter neither flushes nor closes the previous
    ''' StreamWriter. Any buffered output stays with the old object.
    ''' </summary>
    Public Property debugSW As StreamWriter
        Get
            debugSW = vdebugSW
        End Get
        Set(value As StreamWriter)
            vdebugSW = value
        End Set
    End Property
    ''' <summary>
    ''' This hands out the live list, not a copy. Callers that add or remove items change the shared
    ''' state seen everywhere else.
    ''' </summary>
    Public Property RevitMKElements As List(Of cl_ExistingRevitElements)
        Get
            RevitMKElements = vRevitMKElements
        End Get
        Set(value As List(Of cl_ExistingRevitElements))
            vRevitMKElements = value
        End Set
    End Property
    Public Property UnrelatedKNElements As List(Of cl_ExistingUnrelatedKNRevitElements)
        Get
            UnrelatedKNElements = vUnrelatedKNElements
        End Get
        Set(value As List(Of cl_ExistingUnrelatedKNRevitElements))
            vUnrelatedKNElements = value
        End Set
    End Property
    Public Property Lst_DocUsers As List(Of cl_DocUsers)
        Get
            Lst_DocUsers = vLst_DocUsers
        End Get
        Set(value As List(Of cl_DocUsers))
            vLst_DocUsers = value
        End Set
    End Property
    Public Property NxtGenListofProjects As List(Of cl_Projects)
        Get
            NxtGenListofProjects = vNxtGenListofProjects
        End Get
        Set(value As List(Of cl_Projects))
            vNxtGenListofProjects = value
        End Set
    End Property
    Public Property kn_CurrentDoc As List(Of cl_kn_CurrentDoc)
        Get
            kn_CurrentDoc = vkn_CurrentDoc
        End Get
        Set(value As List(Of cl_kn_CurrentDoc))
            vkn_CurrentDoc = value
        End Set
    End Property
    Public Property kn_NextGenDoc As List(Of cl_kn_NextGenDoc)
        Get
            kn_NextGenDoc = vkn_NextGenDoc
        End Get
        Set(value As List(Of cl_kn_NextGenDoc))
            vkn_NextGenDoc = value
        End Set
    End Property
    ''' <summary>
    ''' disabledDoc and disabledDocName are stored separately. Setting one never updates the other.
    ''' </summary>
    Public Property disabledDoc As Document
        Get
            disabledDoc = vdisabledDoc
        End Get
        Set(value As Document)
            vdisabledDoc = value
        End Set
    End Property
    Public Property mk_UserGUID As String
        Get
            mk_UserGUID = vmk_UserGUID
        End Get
        Set(value As String)
            vmk_UserGUID = value
        End Set
    End Property
    Public Property RevitInstanceGUID As String
        Get
            RevitInstanceGUID = vRevitInstanceGUID
        End Get
        Set(value As String)
            vRevitInstanceGUID = value
        End Set
    End Property

    Public Property mk_ServerSideDataUpdated As String
        Get
            mk_ServerSideDataUpdated = vmk_ServerSideDataUpdated
        End Get
        Set(value As String)
            vmk_ServerSideDataUpdated = value
        End Set
    End Property

    Public Property mk_LocalSideDataUpdated As String
        Get
            mk_LocalSideDataUpdated = vmk_LocalSideDataUpdated
        End Get
        Set(value As String)
            vmk_LocalSideDataUpdated = value
        End Set
    End Property

    Public Property SharedDroppedNode As DevComponents.AdvTree.Node
        Get
            SharedDroppedNode = vSharedDroppedNode
        End Get
        Set(value As DevComponents.AdvTree.Node)
            vSharedDroppedNode = value
        End Set
    End Property

    Public Property SharedDroppedPNode As DevComponents.AdvTree.Node
        Get
            SharedDroppedPNode = vSharedDroppedPNode
        End Get
        Set(value As DevComponents.AdvTree.Node)
            vSharedDroppedPNode = value
        End Set
    End Property

    Public Property SharedDroppedKeyValue As String
        Get
            SharedDroppedKeyValue = vSharedDroppedKeyValue
        End Get
        Set(value As String)
            vSharedDroppedKeyValue = value
        End Set
    End Property

    Public Property disabledDocName As String
        Get
            disabledDocName = vdisabledDocName
        End Get
        Set(value As String)
            vdisabledDocName = value
        End Set
    End Property

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread. None of these properties locks,
    ''' so values read or written from such a handler are not synchronised with Revit's own thread.
    ''' </summary>
    Public Property SharedTimer As System.Timers.Timer
        Get
            SharedTimer = vSharedTimer
        End Get
        Set(value As System.Timers.Timer)
            vSharedTimer = value
        End Set
    End Property

    Public Property windowHwnd As IntPtr
        Get
            windowHwnd = vWindowHwnd
        End Get
        Set(value As IntPtr)
            vWindowHwnd = value
        End Set
    End Property

    ''' <summary>
    ''' The module only stores this transaction. Starting, committing or rolling it back is left to
    ''' whoever holds the reference.
    ''' </summary>
    Public Property rollBackTrans As Transaction
        Get
            rollBackTrans = vrollBackTrans
        End Get
        Set(value As Transaction)
            vrollBackTrans = value
        End Set
    End Property

    Public Property clausestoBeUpdated As List(Of String)
        Get
            clausestoBeUpdated = vclausestoBeUpdated
        End Get
        Set(value As List(Of String))
            vclausestoBeUpdated = value
        End Set
    End Property

    Public Property WPFWidth As Integer
        Get
            WPFWidth = vWPFWidth
        End Get
        Set(value As Integer)
            vWPFWidth = value
        End Set
    End Property

    Public Property WPFHeight As Integer
        Get
            WPFHeight = vWPFHeight
        End Get
        Set(value As Integer)
            vWPFHeight = value
        End Set
    End Property

    ''' <summary>
    ''' This returns the live table, not a copy. Replacing it drops the reference to the original
    ''' one created at module initialisation.
    ''' </summary>
    Public Property updateReportDT As DataTable
        Get
            updateReportDT = vupdateReportDT
        End Get
        Set(value As DataTable)
            vupdateReportDT = value
        End Set
    End Property
    Public Property SharedDroppedGUIDValue As String
        Get
            SharedDroppedGUIDValue = vSharedDroppedGUIDValue
        End Get
        Set(value As String)
            vSharedDroppedGUIDValue = value
        End Set
    End Property
    Public Property SharedDroppedWS_GUIDValue As String
        Get
            SharedDroppedWS_GUIDValue = vSharedDroppedWS_GUIDValue
        End Get
        Set(value As String)
            vSharedDroppedWS_GUIDValue = value
        End Set
    End Property
    Public Property sharedUIApp As Autodesk.Revit.UI.UIControlledApplication
        Get
            sharedUIApp = vsharedUIApp
        End Get
        Set(value As Autodesk.Revit.UI.UIControlledApplication)
            vsharedUIApp = value
        End Set
    End Property
    Public Property revitVer As String
        Get
            revitVer = vrevitVer
        End Get
        Set(value As String)
            vrevitVer = value
        End Set
    End Property

    Public Property sharedDataFramework As DockablePaneProviderData
        Get
            sharedDataFramework = vsharedDataFramework
        End Get
        Set(value As DockablePaneProviderData)
            vsharedDataFramework = value
        End Set
    End Property

    ''' <summary>
    ''' This property wraps the public field vfrm_Ini, so setting either the property or the field
    ''' changes the same value.
    ''' </summary>
    Public Property frm_Ini As Boolean
        Get
            frm_Ini = vfrm_Ini
        End Get
        Set(value As Boolean)
            vfrm_Ini = value
        End Set
    End Property

    Public Property NewReconcileClicked As Boolean
        Get
            NewReconcileClicked = vNewReconcileClicked
        End Get
        Set(value As Boolean)
            vNewReconcileClicked = value
        End Set
    End Property

    Public Property DocOpening As Boolean
        Get
            DocOpening = vDocOpening
        End Get
        Set(value As Boolean)
            vDocOpening = value
        End Set
    End Property

    Public Property internetConnectionAvaiable As Boolean
        Get
            internetConnectionAvaiable = vinternetConnectionAvaiable
        End Get
        Set(value As Boolean)
            vinternetConnectionAvaiable = value
        End Set
    End Property

    Public Property internetConnectionDialogClicked As Boolean
        Get
            internetConnectionDialogClicked = vinternetConnectionDialogClicked
        End Get
        Set(value As Boolean)
            vinternetConnectionDialogClicked = value
        End Set
    End Property
    Public Property manRefreshBtnClick As Boolean
        Get
            manRefreshBtnClick = vmanRefreshBtnClick
        End Get
        Set(value As Boolean)
            vmanRefreshBtnClick = value
        End Set
    End Property
    Public Property syncedWithCentral As Boolean
        Get
            syncedWithCentral = vsyncedWithCentral
        End Get
        Set(value As Boolean)
            vsyncedWithCentral = value
        End Set
    End Property
    Public Property ProcessedUpdaterOnce As Boolean
        Get
            ProcessedUpdaterOnce = vProcessedUpdaterOnce
        End Get
        Set(value As Boolean)
            vProcessedUpdaterOnce = value
        End Set
    End Property
    Public Property suppressKill As Boolean
        Get
            suppressKill = vsuppressKill
        End Get
        Set(value As Boolean)
            vsuppressKill = value
        End Set
    End Property
    ''' <summary>
    ''' This is the flag KNParmUpdater.Execute checks first. While it is True, modified elements
    ''' receive no keynote writes from that updater.
    ''' </summary>
    Public Property ManRefresh As Boolean
        Get
            ManRefresh = vManRefresh
        End Get
        Set(value As Boolean)
            vManRefresh = value
        End Set
    End Property
    Public Property isDocOpening As Boolean
        Get
            isDocOpening = visDocOpening
        End Get
        Set(value As Boolean)
            visDocOpening = value
        End Set
    End Property
    Public Property isRevitIdol As Boolean
        Get
            isRevitIdol = visRevitIdol
        End Get
        Set(value As Boolean)
            visRevitIdol = value
        End Set
    End Property
    Public Property disabledFix As Boolean
        Get
            disabledFix = vdisabledFix
        End Get
        Set(value As Boolean)
            vdisabledFix = value
        End Set
    End Property
    Public Property timer_attempts As Integer
        Get
            timer_attempts = vtimer_attempts
        End Get
        Set(value As Integer)
            vtimer_attempts = value
        End Set
    End Property
    Public Property ErrorCode As Integer
        Get
            ErrorCode = vErrorCode
        End Get
        Set(value As Integer)
            vErrorCode = value
        End Set
    End Property
    Public Property Searching As Boolean
        Get
            Searching = vSearching
        End Get
        Set(value As Boolean)
            vSearching = value
        End Set
    End Property
    Public Property wasReloadSucessfull As Boolean
        Get
            wasReloadSucessfull = vwasReloadSucessfull
        End Get
        Set(value As Boolean)
            vwasReloadSucessfull = value
        End Set
    End Property
    Public Property formdoc As Document
        Get
            formdoc = vformdoc
        End Get
        Set(value As Document)
            vformdoc = value
        End Set
    End Property
    Public Property SharedBol As Boolean
        Get
            SharedBol = vSharedBol
        End Get
        Set(value As Boolean)
            vSharedBol = value
        End Set
    End Property
    Public Property dbLocation As String
        Get
            dbLocation = vdbLocation
        End Get
        Set(value As String)
            vdbLocation = value
        End Set
    End Property
    Public Property SharedPracaticeGUID As String
        Get
            SharedPracaticeGUID = vSharedPracaticeGUID
        End Get
        Set(value As String)
            vSharedPracaticeGUID = value
        End Set
    End Property
    Public Property SharedPracaticeName As String
        Get
            SharedPracaticeName = vSharedPracaticeName
        End Get
        Set(value As String)
            vSharedPracaticeName = value
        End Set
    End Property
    Public Property docPaneID As DockablePaneId
        Get
            docPaneID = vdocPaneID
        End Get
        Set(value As DockablePaneId)
            vdocPaneID = value
        End Set
    End Property
    Public Property SharedGUID As String
        Get
            SharedGUID = vSharedGUID
        End Get
        Set(value As String)
            vSharedGUID = value
        End Set
    End Property
    ''' <summary>
    ''' Stores an UpdaterId for other code. It is not linked to KNParmUpdater's own shared id unless
    ''' something assigns that value here.
    ''' </summary>
    Public Property updaterId As UpdaterId
        Get
            updaterId = vupdaterId
        End Get
        Set(value As UpdaterId)
            vupdaterId = value
        End Set
    End Property
    Public Property updaterRunning As Boolean
        Get
            updaterRunning = vupdaterRunning
        End Get
        Set(value As Boolean)
            vupdaterRunning = value
        End Set
    End Property
    Public Property DragDropRunning As Boolean
        Get
            DragDropRunning = vDragDropRunning
        End Get
        Set(value As Boolean)
            vDragDropRunning = value
        End Set
    End Property
    Public Property docKNPathLoc As String
        Get
            docKNPathLoc = vdocKNPathLoc
        End Get
        Set(value As String)
            vdocKNPathLoc = value
        End Set
    End Property
    Public Property docKNTime As String
        Get
            docKNTime = vdocKNTime
        End Get
        Set(value As String)
            vdocKNTime = value
        End Set
    End Property
    ''' <summary>
    ''' The property is declared String while vcounter is Integer, so each get and set converts
    ''' implicitly. For example, setting "3" stores 3 and reading it returns "3", while a
    ''' non-numeric string fails to convert on set.
    ''' </summary>
    Public Property counter As String
        Get
            counter = vcounter
        End Get
        Set(value As String)
            vcounter = value
        End Set
    End Property
    Public Property failedGUID As String
        Get
            failedGUID = vfailedGUID
        End Get
        Set(value As String)
            vfailedGUID = value
        End Set
    End Property
    Public Property notificationDiaShowing As Boolean
        Get
            notificationDiaShowing = vnotificationDiaShowing
        End Get
        Set(value As Boolean)
            vnotificationDiaShowing = value
        End Set
    End Property
    ''' <summary>
    ''' This reads 0 until assigned, because its field was initialised with Nothing.
    ''' </summary>
    Public Property txtFormat As Integer
        Get
            txtFormat = vtxtFormat
        End Get
        Set(value As Integer)
            vtxtFormat = value
        End Set
    End Property
    Public Property DocStateIni As Boolean
        Get
            DocStateIni = vDocStateIni
        End Get
        Set(value As Boolean)
            vDocStateIni = value
        End Set
    End Property
    Public Property KNFileOutOfDate As Boolean
        Get
            KNFileOutOfDate = vKNFileOutOfDate
        End Get
        Set(value As Boolean)
            vKNFileOutOfDate = value
        End Set
    End Property
    ''' <summary>
    ''' Point is a structure, so the getter returns a copy. To change the stored position, assign a
    ''' whole new Point rather than altering X or Y on the result.
    ''' </summary>
    Public Property Pos As System.Drawing.Point
        Get
            Pos = vPos
        End Get
        Set(value As System.Drawing.Point)
            vPos = value
        End Set
    End Property
    Public Property iniKNFileSHown As Boolean
        Get
            iniKNFileSHown = viniKNFileSHown
        End Get
        Set(value As Boolean)
            viniKNFileSHown = value
        End Set
    End Property
    Public Property Registered As Boolean
        Get
            Registered = vRegistered
        End Get
        Set(value As Boolean)
            vRegistered = value
        End Set
    End Property
    Public Property Dortedex As Boolean
        Get
            Dortedex = vDortedex
        End Get
        Set(value As Boolean)
            vDortedex = value
        End Set
    End Property
    Public Property newKNSet As Boolean
        Get
            newKNSet = vnewKNSet
        End Get
        Set(value As Boolean)
            vnewKNSet = value
        End Set
    End Property
    Public Property NotificationTime As Date
        Get
            NotificationTime = vNotificationTime
        End Get
        Set(value As Date)
            vNotificationTime = value
        End Set
    End Property
    ''' <summary>
    ''' The ExternalEvent and its handler are kept in separate fields. Setting ExEvent does not set
    ''' handler, and the same holds for the place-keynote pair below.
    ''' </summary>
    Public Property ExEvent As ExternalEvent
        Get
            ExEvent = vExEvent
        End Get
        Set(value As ExternalEvent)
            vExEvent = value
        End Set
    End Property
    Public Property handler As ExtEvent
        Get
            handler = vhandler
        End Get
        Set(value As ExtEvent)
            vhandler = value
        End Set
    End Property
    Public Property ExEventPlaceKeynote As ExternalEvent
        Get
            ExEventPlaceKeynote = vExEventPlaceKeynote
        End Get
        Set(value As ExternalEvent)
            vExEventPlaceKeynote = value
        End Set
    End Property
    Public Property handlerPlaceKeynote As ExtEventPlaceKeynote
        Get
            handlerPlaceKeynote = vhandlerPlaceKeynote
        End Get
        Set(value As ExtEventPlaceKeynote)
            vhandlerPlaceKeynote = value
        End Set
    End Property
    Public Property droppedNode As DevComponents.AdvTree.Node
        Get
            droppedNode = vdroppedNode
        End Get
        Set(value As DevComponents.AdvTree.Node)
            vdroppedNode = value
        End Set
    End Property
    Public Property ri As ResultItem
        Get
            ri = vri
        End Get
        Set(value As ResultItem)
            vri = value
        End Set
    End Property
    Public Property foundDocNode As DevComponents.AdvTree.Node
        Get
            foundDocNode = vfoundDocNode
        End Get
        Set(value As DevComponents.AdvTree.Node)
            vfoundDocNode = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until assigned, since the backing field is never created in this module.
    ''' </summary>
    Public Property exclusions As IList(Of String)
        Get
            exclusions = vexclusions
        End Get
        Set(value As IList(Of String))
            vexclusions = value
        End Set
    End Property
    ''' <summary>
    ''' Only a reference to the form is stored here. The module never shows, closes or disposes it.
    ''' </summary>
    Public Property sharedFrm As System.Windows.Forms.Form
        Get
            sharedFrm = vsharedFrm
        End Get
        Set(value As System.Windows.Forms.Form)
            vsharedFrm = value
        End Set
    End Property

    Public Property sharedRefresh As Boolean
        Get
            sharedRefresh = vsharedRefresh
        End Get
        Set(value As Boolean)
            vsharedRefresh = value
        End Set
    End Property
    Public Property docNeedsSaved As Boolean
        Get
            docNeedsSaved = vdocNeedsSaved
        End Get
        Set(value As Boolean)
            vdocNeedsSaved = value
        End Set
    End Property
    ''' <summary>
    ''' This string starts empty, like the other path fields, and nothing here checks that the path
    ''' exists.
    ''' </summary>
    Public Property bakKNPath As String
        Get
            bakKNPath = vbakKNPath
        End Get
        Set(value As String)
            vbakKNPath = value
        End Set
    End Property

End Module
