' Stand-in for the VSTO runtime (Microsoft.Office.Tools and Microsoft.VisualStudio.Tools.Applications),
' which can't be had here: the base class of an add-in and what loads one the way VSTO does.
Imports System.Reflection

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    ''' <summary>Marks the class VSTO constructs when it loads the add-in.</summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal index As Integer)
        End Sub
    End Class

    ''' <summary>The values an add-in keeps between sessions, by member name.</summary>
    Public Class CachedDataHost
        Private ReadOnly _cached As New Dictionary(Of String, Object)

        Public ReadOnly Property IsCacheInitialized() As Boolean
            Get
                Return _cached.Values.Any(Function(v) v IsNot Nothing)
            End Get
        End Property

        Public Sub StartCaching(ByVal host As Object, ByVal memberName As String)
            If Not _cached.ContainsKey(memberName) Then _cached(memberName) = Nothing
        End Sub

        Public Sub StopCaching(ByVal host As Object, ByVal memberName As String)
            _cached.Remove(memberName)
        End Sub

        Public Function IsCached(ByVal host As Object, ByVal memberName As String) As Boolean
            Return _cached.ContainsKey(memberName)
        End Function

        Public Function NeedsFill(ByVal host As Object, ByVal memberName As String) As Boolean
            Return _cached.ContainsKey(memberName) AndAlso _cached(memberName) IsNot Nothing
        End Function

        ''' <summary>Writes each cached value into the host's field or property of that name.</summary>
        Public Sub FillCachedData(ByVal host As Object)
            Const flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            For Each pair In _cached.Where(Function(p) p.Value IsNot Nothing)
                Dim field = host.GetType().GetField(pair.Key, flags)
                If field IsNot Nothing Then
                    field.SetValue(host, pair.Value)
                Else
                    host.GetType().GetProperty(pair.Key, flags)?.SetValue(host, pair.Value)
                End If
            Next
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools

    ''' <summary>What VSTO hands the add-in's constructor.</summary>
    Public Class Factory
    End Class

    ''' <summary>
    ''' The base of a VSTO add-in: its host items come from the service provider, its start-up runs
    ''' in VSTO's order (Initialize, InitializeDataBindings, FinishInitialization) and raises Startup.
    ''' </summary>
    Public MustInherit Class AddInBase
        Implements IDisposable

        Private ReadOnly _serviceProvider As IServiceProvider
        Private ReadOnly _dataHost As New Global.Microsoft.VisualStudio.Tools.Applications.Runtime.CachedDataHost()

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(ByVal factory As Factory, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
            _serviceProvider = serviceProvider
        End Sub

        Protected ReadOnly Property DataHost() As Global.Microsoft.VisualStudio.Tools.Applications.Runtime.CachedDataHost
            Get
                Return _dataHost
            End Get
        End Property

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Function CreateRibbonExtensibilityObject() As Global.Microsoft.Office.Core.IRibbonExtensibility
            Return Nothing
        End Function

        Protected Sub BeginInit()
        End Sub

        Protected Sub EndInit()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The host item of that name, as the host's service provider hands it out.</summary>
        Protected Function GetHostItem(Of T)(ByVal type As Type, ByVal name As String) As T
            Dim provider = TryCast(_serviceProvider.GetService(GetType(IHostItemProvider)), IHostItemProvider)
            If provider IsNot Nothing Then Return CType(provider.GetHostObject(type, name), T)
            Return CType(_serviceProvider.GetService(type), T)
        End Function

        ' What the runtime calls, in VSTO's order.
        Friend Sub RunInitialize()
            Initialize()
        End Sub

        Friend Sub RunInitializeDataBindings()
            InitializeDataBindings()
        End Sub

        Friend Sub RunFinishInitialization()
            FinishInitialization()
        End Sub

        Friend Function RunCreateRibbonExtensibilityObject() As Global.Microsoft.Office.Core.IRibbonExtensibility
            Return CreateRibbonExtensibilityObject()
        End Function

        Friend Sub RunShutdown()
            OnShutdown()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>Hands out the host's objects by name ("Application").</summary>
    Public Interface IHostItemProvider
        Function GetHostObject(ByVal primaryType As Type, ByVal primaryCookie As String) As Object
    End Interface

End Namespace

Namespace Microsoft.Office.Tools.Ribbon

    ''' <summary>Makes the ribbon objects of an add-in.</summary>
    Public Class RibbonFactory
    End Class

    ''' <summary>The add-in's designer ribbons; this add-in serves its ribbon as XML instead.</summary>
    Public Class RibbonCollectionBase
        Protected Sub New(ByVal factory As RibbonFactory)
        End Sub
    End Class

End Namespace

Namespace Microsoft.VisualStudio.Tools.Applications

    ''' <summary>
    ''' Loads an add-in as the VSTO runtime does: finds the class marked StartupObjectAttribute in
    ''' its assembly, constructs it with a Factory and a service provider that hands out the host's
    ''' items by name, runs its start-up (Initialize, InitializeDataBindings, FinishInitialization,
    ''' which raises Startup), asks it for its ribbon, and on Unload raises Shutdown.
    ''' </summary>
    Public Class AddInLoader
        Private ReadOnly _addIn As Global.Microsoft.Office.Tools.AddInBase
        Private ReadOnly _ribbon As Global.Microsoft.Office.Core.IRibbonExtensibility
        Private _loaded As Boolean

        Private Sub New(ByVal addIn As Global.Microsoft.Office.Tools.AddInBase)
            _addIn = addIn
            _addIn.RunInitialize()
            _addIn.RunInitializeDataBindings()
            _addIn.RunFinishInitialization()
            _ribbon = _addIn.RunCreateRibbonExtensibilityObject()
            _loaded = True
        End Sub

        ''' <summary>Loads the add-in of that assembly file with the host's items ("Application" and so on).</summary>
        Public Shared Function Load(ByVal assemblyPath As String, ByVal hostItems As IDictionary(Of String, Object)) As AddInLoader
            Return Load(Assembly.LoadFrom(assemblyPath), hostItems)
        End Function

        Public Shared Function Load(ByVal addInAssembly As Assembly, ByVal hostItems As IDictionary(Of String, Object)) As AddInLoader
            Dim startup = addInAssembly.GetTypes().FirstOrDefault(Function(t) t.GetCustomAttributes(GetType(Runtime.StartupObjectAttribute), False).Length > 0)
            If startup Is Nothing Then Throw New InvalidOperationException(addInAssembly.GetName().Name & " holds no class marked StartupObjectAttribute.")
            Dim provider As New HostServiceProvider(hostItems)
            Dim addIn = DirectCast(Activator.CreateInstance(startup, New Object() {New Global.Microsoft.Office.Tools.Factory(), provider}), Global.Microsoft.Office.Tools.AddInBase)
            Return New AddInLoader(addIn)
        End Function

        Public ReadOnly Property AddIn() As Global.Microsoft.Office.Tools.AddInBase
            Get
                Return _addIn
            End Get
        End Property

        ''' <summary>The ribbon the add-in handed out, or Nothing.</summary>
        Public ReadOnly Property Ribbon() As Global.Microsoft.Office.Core.IRibbonExtensibility
            Get
                Return _ribbon
            End Get
        End Property

        ''' <summary>Raises Shutdown and lets the add-in go.</summary>
        Public Sub Unload()
            If Not _loaded Then Return
            _loaded = False
            _addIn.RunShutdown()
            _addIn.Dispose()
        End Sub

        Private Class HostServiceProvider
            Implements IServiceProvider, Global.Microsoft.Office.Tools.IHostItemProvider

            Private ReadOnly _items As IDictionary(Of String, Object)

            Public Sub New(ByVal items As IDictionary(Of String, Object))
                _items = items
            End Sub

            Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
                If serviceType Is GetType(Global.Microsoft.Office.Tools.IHostItemProvider) Then Return Me
                Return _items.Values.FirstOrDefault(Function(v) serviceType.IsInstanceOfType(v))
            End Function

            Public Function GetHostObject(ByVal primaryType As Type, ByVal primaryCookie As String) As Object Implements Global.Microsoft.Office.Tools.IHostItemProvider.GetHostObject
                Dim item As Object = Nothing
                If Not _items.TryGetValue(primaryCookie, item) OrElse Not primaryType.IsInstanceOfType(item) Then
                    Throw New ArgumentException("The host has no item " & primaryCookie & " of type " & primaryType.Name)
                End If
                Return item
            End Function
        End Class
    End Class

End Namespace
