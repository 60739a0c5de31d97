' Hosts the Visio add-in. Startup records the thread cultures, switches them to French when
' Visio's language is 1036, checks Visio's major version, and from version 11 on creates an
' ApplicationEventSink and registers it for application marker events. Ribbon1 reaches the button
' handlers through Globals.ThisAddIn; they use the sink to find the active document's nicDrawing
' before toggling its explorer window or running a report through the "VisRpt" add-on. Shutdown
' undoes startup in reverse order. The partial class binds Application and Globals.ThisAddIn in
' Initialize, before FinishInitialization raises Startup.
Imports System.Threading
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Visio = Microsoft.Office.Interop.Visio

Public Class ThisAddIn

    Public Products As New nicProducts
    Friend TempFolderOpened As Boolean = False

    ''' <summary>
    ''' Assigned once by Startup and cleared by Shutdown. The dialog, report and error-display code
    ''' use it, while the document guards read Application directly.
    ''' </summary>
    Private _visioApplication As Visio.Application

    ''' <summary>
    ''' The advise registration returned by AddAdvise, kept so Shutdown can delete it. It stays
    ''' Nothing when the version check fails.
    ''' </summary>
    Private _markerEvent As Visio.Event
    ''' <summary>
    ''' Created only when the Visio major version is 11 or higher. Every handler that needs the
    ''' active document's nicDrawing reaches it through this sink's GetDrawing.
    ''' </summary>
    Private _applicationEventSink As ApplicationEventSink


    ''' <summary>These two members are needed to keep track of the original value
    ''' of the Application culture. </summary>
    Private _currentCulture As Integer = 0
    ''' <summary>
    ''' Both values are stored as LCIDs and compared by LCID in Shutdown. They are replaced only
    ''' once, because Startup's body is guarded by the Nothing check on _visioApplication.
    ''' </summary>
    Private _currentUICulture As Integer = 0

    ''' <summary>
    ''' Returns Nothing before Startup has run, after Shutdown, or when Visio is older than version
    ''' 11.
    ''' </summary>
    Public ReadOnly Property AppEventSink As ApplicationEventSink
        Get
            Return _applicationEventSink
        End Get
    End Property

    ''' <summary>
    ''' Runs after Initialize has bound Application. The version string is parsed with the invariant
    ''' culture and then narrowed, so "15.0" becomes 15.0 and then majorVer 15, which takes the
    ''' branch that creates the sink. Only COMException is caught, so any other failure propagates
    ''' to the host.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup

        Dim eventList As Visio.EventList
        Dim msg As String
        Dim majorVer As Short = 0

        Try
            ' Keeps the body from running twice: a second Startup would overwrite the saved
            ' cultures and register a second advise.
            If _visioApplication Is Nothing Then

                ' Save the Visio application reference.
                _visioApplication = Application

                ' Save the original culture so the add-in works independently of the
                ' user's culture.
                _currentCulture = Thread.CurrentThread.CurrentCulture.LCID
                _currentUICulture = Thread.CurrentThread.CurrentUICulture.LCID
                ' Application.Language reports an LCID, and 1036 is French (France). Both the
                ' formatting culture and the UI culture are set to neutral French, so localized
                ' resources and formatting follow Visio rather than the user's settings.
                If (Application.Language = 1036) Then
                    Thread.CurrentThread.CurrentCulture = New CultureInfo("fr")
                    Thread.CurrentThread.CurrentUICulture = New CultureInfo("fr")
                End If

                ' This add-in may not work with earlier Visio versions. We should make
                ' sure that it doesn't work with versions that fail a basic compatibility test.

                majorVer = CType(Convert.ToDouble(_visioApplication.Version, CultureInfo.InvariantCulture), Short)
                ' Below version 11 neither the sink nor the advise is created, so
                ' _applicationEventSink and _markerEvent stay Nothing.
                If (0 = majorVer) Or (majorVer < 11) Then

                    ' This add-in relies on core functionality that is not available before
                    ' Visio version 11. Unless the AlertResponse is
                    ' set to non-zero, we are suppressing alerts.

                    If (0 = _visioApplication.AlertResponse) Then
                        ' Can't localize before we check Visio version!
                        msg = Common.StringUtils.LoadString("SampleAppName")
                        ' The message appears only when AlertResponse is 0. The loaded application
                        ' name serves both as the format argument and as the dialog caption.
                        MessageBox.Show(String.Format(CultureInfo.CurrentCulture, _
                                                      Common.StringUtils.LoadString("ErrorVisioVersion"), msg), _
                                        msg, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End If

                Else
                    ' Attach to the necessary events.
                    _applicationEventSink = New ApplicationEventSink(_visioApplication)

                    ' Subscribe the event sink to the application's marker events.
                    eventList = _visioApplication.EventList
                    ' The two event codes are added and cast to Short to form a single
                    ' application-scope marker event code. Visio then calls the sink for each
                    ' marker event; the two empty strings leave the method and target arguments
                    ' unset.
                    _markerEvent = eventList.AddAdvise(CType((Visio.VisEventCodes.visEvtApp + Visio.VisEventCodes.visEvtMarker), Short), _applicationEventSink, "", "")
                End If
            End If

        Catch ex As COMException

            Common.LogException(ex)
            ' Nothing is passed as the owner, so no Visio window is given to the display routine
            ' during startup.
            Common.DisplayException(Nothing, ex)

        End Try

    End Sub

    ''' <summary>
    ''' The order matters: flag the sink, remove the advise, dispose the sink, and only then drop
    ''' the application reference. Each step checks for Nothing, so it also works when Startup never
    ''' created the sink.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown

        Try

            ' Avoid possible race condition between Visio background unload thread
            ' and VSTO CLR finalizer thread.
            If _applicationEventSink IsNot Nothing Then
                ' This is set before the advise is removed, so any callback still arriving during
                ' teardown already sees the flag.
                _applicationEventSink.IsQuiting = True
            End If
            If _markerEvent IsNot Nothing Then
                ' Deleting the advise removes the sink from Visio's EventList, so no marker event
                ' reaches the sink after it is disposed below.
                _markerEvent.Delete()
                _markerEvent = Nothing
            End If

            ' Clear up the eventSink explicitely before _visioApplication is set to null.
            If _applicationEventSink IsNot Nothing Then
                _applicationEventSink.Dispose()
            End If
            _applicationEventSink = Nothing
            _visioApplication = Nothing

            ' Restore the original culture of the host application.
            If (_currentCulture <> Thread.CurrentThread.CurrentCulture.LCID) Then
                ' This resets only when the thread culture differs from the one saved at Startup,
                ' for example when it was switched to French.
                Thread.CurrentThread.CurrentCulture = New CultureInfo(_currentCulture)
            End If
            If (_currentUICulture <> Thread.CurrentThread.CurrentUICulture.LCID) Then
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(_currentUICulture)
            End If
        Catch ex As COMException

            Common.LogException(ex)
            Common.DisplayException(Nothing, ex)
        End Try

    End Sub

#Region "Ribbon XML"

    ''' <summary>
    ''' Holds the Ribbon1 instance that Office uses for GetCustomUI and the button callbacks.
    ''' </summary>
    Friend Property AddInRibbon As Ribbon1

    ''' <summary>
    ''' Office calls this once to get the ribbon extension. The new Ribbon1 is both stored and
    ''' returned, so the add-in can later reach the same object that Office calls.
    ''' </summary>
    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        AddInRibbon = New Ribbon1()
        Return AddInRibbon
    End Function

    ''' <summary>
    ''' The same message is shown when there is no active document and when the sink has no
    ''' nicDrawing for it. Both cases count as not being a template drawing.
    ''' </summary>
    Public Sub OnActionToggleNCSWindow()
        If Application.ActiveDocument Is Nothing Then
            MessageBox.Show("This window is for use with Nortavel Visio Template based drawings only", "MineRo Explorer", MessageBoxButtons.OK)
            Return
        End If
        Try
            Dim nicDrw As nicDrawing

            ' The sink is dereferenced here, so this path depends on Startup having created it.
            nicDrw = _applicationEventSink.GetDrawing(Application.ActiveDocument)

            If nicDrw IsNot Nothing Then
                nicDrw.ToggleExplorerWindow()
            Else
                MessageBox.Show("This window is for use with Nortavel Visio Template based drawings only", "MineRo Explorer", MessageBoxButtons.OK)
            End If
        Catch ex As COMException
            Common.LogException(ex)
            Common.DisplayException(_visioApplication, ex)
        End Try
    End Sub

    Public Sub OnActionOpenSettings()
        Try
            ' This opens modally with the Visio application passed in, so the ribbon callback does
            ' not return until the dialog closes.
            Dim sDialog = New SettingsDialog(_visioApplication)
            sDialog.ShowDialog()
        Catch ex As COMException
            Common.LogException(ex)
            Common.DisplayException(_visioApplication, ex)
        End Try
    End Sub

    Public Sub OnActionOpenAbout()
        Try
            Dim ABox = New AboutBox
            ABox.ShowDialog()
        Catch ex As COMException
            Common.LogException(ex)
            Common.DisplayException(_visioApplication, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the sink yields a nicDrawing for the active document. A COMException
    ''' is logged and shown and then yields False.
    ''' </summary>
    Public Function IsNicDrawingActive() As Boolean
        If Application.ActiveDocument Is Nothing Then
            Return False
        End If
        Try
            Dim nicDrw As nicDrawing

            nicDrw = _applicationEventSink.GetDrawing(Application.ActiveDocument)

            If nicDrw IsNot Nothing Then
                Return True
            End If

        Catch ex As COMException
            Common.LogException(ex)
            Common.DisplayException(_visioApplication, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Scans the custom-property rows of the active document's ShapeSheet. Each row whose universal
    ''' name starts with "visPropRpt" holds a report definition as XML in its value formula. It
    ''' returns True on the first definition whose Name element text equals rptName exactly, with
    ''' case counting. A document with no such rows returns False.
    ''' </summary>
    Public Function ReportExists(ByVal rptName As String) As Boolean
        ' RowCount is zero-based here via the -1, and a section with no rows skips the loop.
        For rowIndex = 0 To _visioApplication.ActiveDocument.DocumentSheet.RowCount(CType(Visio.VisSectionIndices.visSectionProp, Short)) - 1
            Dim rowName As String

            rowName = _visioApplication.ActiveDocument.DocumentSheet.CellsSRC(CType(Visio.VisSectionIndices.visSectionProp, Short), CType(rowIndex, Short), CType(Visio.VisCellIndices.visCustPropsLabel, Short)).RowNameU

            ' "visPropRpt" is exactly 10 characters, so this tests the prefix. For example, a row
            ' named visPropRpt2 matches, and a row named visProp does not.
            If Strings.Left(rowName, 10) = "visPropRpt" Then

                Dim xmlStr = _visioApplication.ActiveDocument.DocumentSheet.CellsSRC(CType(Visio.VisSectionIndices.visSectionProp, Short), CType(rowIndex, Short), CType(Visio.VisCellIndices.visCustPropsValue, Short)).FormulaU

                Dim xmlDoc = New System.Xml.XmlDocument()

                xmlDoc.LoadXml(xmlStr)

                Dim root = xmlDoc.DocumentElement
                Dim nsmgr As Xml.XmlNamespaceManager = New Xml.XmlNamespaceManager(xmlDoc.NameTable)
                ' XPath has no syntax for a default namespace, so the root's namespace URI is
                ' bound to the prefix "nm". That lets nm:Name match Name elements declared in that
                ' namespace.
                nsmgr.AddNamespace("nm", root.NamespaceURI)
                ' Only the first Name element in document order is compared, even if the
                ' definition has more than one.
                Dim nameNode As System.Xml.XmlNode = root.SelectSingleNode("descendant::nm:Name", nsmgr)

                If nameNode IsNot Nothing Then
                    Console.WriteLine(nameNode.InnerXml)
                    If rptName = nameNode.InnerText Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the first add-on whose universal name is "VisRpt", or Nothing if no add-on has that
    ''' name.
    ''' </summary>
    Private Function GetReportAddon() As Visio.Addon
        For Each addOn As Visio.Addon In _visioApplication.Addons
            If (addOn.NameU = "VisRpt") Then
                Return addOn
            End If
        Next
        Return Nothing
    End Function

    Private Sub RunReport(ByVal reportName As String)
        If Application.ActiveDocument Is Nothing Then
            MessageBox.Show("This report is for use with Nortavel Visio Template based drawings only", "MineRo Explorer", MessageBoxButtons.OK)
            Return
        End If
        Try
            Dim nicDrw As nicDrawing

            nicDrw = _applicationEventSink.GetDrawing(Application.ActiveDocument)

            If nicDrw IsNot Nothing Then
                ' The add-on is looked up before the definition check, but it is used only when
                ' the definition exists.
                Dim reportAddon = GetReportAddon()
                If ReportExists(reportName) = True Then
                    ' The doubled quotes yield a quoted argument, for example
                    ' /rptDefName="Nortavel Cabling Solutions BoM", so names containing spaces
                    ' pass as a single value.
                    reportAddon.Run("/rptDefName=""" & reportName & """")
                Else
                    MessageBox.Show(reportName & " report definition is missing", "MineRo Explorer", MessageBoxButtons.OK)
                End If
            Else
                MessageBox.Show("This report is for use with Nortavel Visio Template based drawings only", "MineRo Explorer", MessageBoxButtons.OK)
            End If

        Catch ex As Runtime.InteropServices.COMException
            Common.LogException(ex)
            Common.DisplayException(_visioApplication, ex)
        End Try
    End Sub

    Public Sub OnActionRunReport1()

        ' This name must equal the Name text inside a visPropRpt row's XML, or ReportExists fails
        ' and the missing-definition message appears.
        RunReport("Nortavel Cabling Solutions BoM Summary")

    End Sub

    Public Sub OnActionRunReport2()

        ' This differs from the summary report's name only by the missing " Summary" suffix; the
        ' comparison is exact, so the two never match each other.
        RunReport("Nortavel Cabling Solutions BoM")

    End Sub


#End Region

End Class

<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0)> _
<Global.System.Security.Permissions.PermissionSetAttribute(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.AddInBase

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Friend WithEvents Application As Visio.Application

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Factory, ByVal serviceProvider As Global.System.IServiceProvider)
        ' Passes the host item names to the base class and publishes the factory through Globals
        ' before any initialization runs.
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Globals.Factory = factory
    End Sub

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' Application must be bound here, before Startup, because ThisAddIn_Startup reads it
        ' immediately.
        Me.Application = Me.GetHostItem(Of Visio.Application)(GetType(Visio.Application), "Application")
        ' Ribbon1's callbacks call the handlers through Globals.ThisAddIn, so it must be set here
        ' during initialization.
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event handled by ThisAddIn_Startup, so that handler runs
        ' only after Initialize has finished.
        Me.OnStartup()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Protected Overrides Sub InitializeDataBindings()
        ' Data binding is bracketed by BeginInit and EndInit. BindToData is empty, so the bracket
        ' currently encloses nothing.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' Cached data is filled only when a data host exists and its cache is already initialized;
        ' otherwise the call does nothing.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub StartCaching(ByVal MemberName As String)
        ' StartCaching, StopCaching, IsCached and NeedsFill all pass this instance and the member
        ' name to the data host, which keeps the cache state.
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.EndInit()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0")> _
    Private Sub InitializeControls()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

End Class
