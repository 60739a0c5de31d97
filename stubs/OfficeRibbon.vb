' Stand-in for Office's ribbon interfaces (Microsoft.Office.Core), which can't be had here.
' Only the members the add-in calls; the host window in Visio.Host.vb plays the ribbon.
Namespace Microsoft.Office.Core

    ''' <summary>What a ribbon callback's owner gives the host: the customUI XML of a ribbon.</summary>
    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    ''' <summary>The loaded ribbon, handed to the onLoad callback.</summary>
    Public Interface IRibbonUI
    End Interface

    ''' <summary>The control a callback is called for.</summary>
    Public Interface IRibbonControl
        ReadOnly Property Id() As String
    End Interface

End Namespace

Namespace Microsoft.Office.Core

    ''' <summary>
    ''' Plays Office's part for a ribbon: reads the customUI XML an add-in's GetCustomUI returns,
    ''' calls its onLoad callback with an IRibbonUI, asks each button's getLabel, getSupertip,
    ''' getEnabled and getVisible callbacks, and calls onAction when a button is clicked.
    ''' </summary>
    Public Class RibbonHost
        Implements IRibbonUI

        Private ReadOnly _owner As IRibbonExtensibility
        Private ReadOnly _buttons As New List(Of RibbonButton)

        Public Sub New(ByVal owner As IRibbonExtensibility, Optional ByVal ribbonId As String = "Microsoft.Visio.Drawing")
            _owner = owner
            Dim xml = System.Xml.Linq.XDocument.Parse(owner.GetCustomUI(ribbonId))
            Dim root = xml.Root
            For Each b In root.Descendants().Where(Function(e) e.Name.LocalName = "button")
                _buttons.Add(New RibbonButton(Me, b))
            Next
            Dim onLoad = CStr(root.Attribute("onLoad"))
            If onLoad IsNot Nothing Then Callback(onLoad, Me)
        End Sub

        Public ReadOnly Property Buttons() As IList(Of RibbonButton)
            Get
                Return _buttons.AsReadOnly()
            End Get
        End Property

        Public Function Button(ByVal id As String) As RibbonButton
            Return _buttons.First(Function(b) b.Id = id)
        End Function

        ''' <summary>Calls the owner's callback of that name with the arguments.</summary>
        Friend Function Callback(ByVal name As String, ParamArray args As Object()) As Object
            Dim method = _owner.GetType().GetMethod(name)
            If method Is Nothing Then Throw New MissingMethodException(_owner.GetType().Name, name)
            Return method.Invoke(_owner, args)
        End Function
    End Class

    ''' <summary>A button of the customUI: its id, its callbacks, and what they answer.</summary>
    Public Class RibbonButton
        Implements IRibbonControl

        Private ReadOnly _host As RibbonHost
        Private ReadOnly _element As System.Xml.Linq.XElement

        Friend Sub New(ByVal host As RibbonHost, ByVal element As System.Xml.Linq.XElement)
            _host = host
            _element = element
        End Sub

        Private Function Attr(ByVal name As String) As String
            Return CStr(_element.Attribute(name))
        End Function

        Public ReadOnly Property Id() As String Implements IRibbonControl.Id
            Get
                Return Attr("id")
            End Get
        End Property

        ''' <summary>A callback's answer, or the static attribute, or the default.</summary>
        Private Function Ask(ByVal name As String, ByVal fallback As Object) As Object
            Dim getter = Attr("get" & Char.ToUpperInvariant(name(0)) & name.Substring(1))
            If getter IsNot Nothing Then Return _host.Callback(getter, Me)
            Dim fixedValue = Attr(name)
            Return If(fixedValue IsNot Nothing, CObj(fixedValue), fallback)
        End Function

        Public ReadOnly Property Label() As String
            Get
                Return CStr(Ask("label", Id))
            End Get
        End Property

        Public ReadOnly Property Supertip() As String
            Get
                Return CStr(Ask("supertip", ""))
            End Get
        End Property

        Public ReadOnly Property Enabled() As Boolean
            Get
                Return CBool(Ask("enabled", True))
            End Get
        End Property

        Public ReadOnly Property Visible() As Boolean
            Get
                Return CBool(Ask("visible", True))
            End Get
        End Property

        ''' <summary>Clicks the button: onAction with this control.</summary>
        Public Sub Click()
            Dim action = Attr("onAction")
            If action IsNot Nothing AndAlso Enabled Then _host.Callback(action, Me)
        End Sub
    End Class

End Namespace
