' Plain data holder for a group: a name, an owning nicBand and an item count. The component-model
' attributes let a property grid show these read-only under General. The band object itself is
' hidden from browsing and is shown through BandName instead.
Imports System.ComponentModel

Public Class nicGroup
    Private _name As String
    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <Category("General")> _
    <Description("Name")> _
    <DefaultValue("")> _
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _band As nicBand
    ''' <summary>
    ''' Browsable(False) keeps the object reference out of the grid, and BandName below shows its
    ''' name.
    ''' </summary>
    <Browsable(False)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <Category("General")> _
    <Description("Band")> _
    <DefaultValue("")> _
    Public Property Band() As nicBand
        Get
            Return _band
        End Get
        Set(ByVal value As nicBand)
            _band = value
        End Set
    End Property

    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <Category("General")> _
    <Description("Band name")> _
    <DefaultValue("")> _
    Public ReadOnly Property BandName() As String
        Get
            ' With no band assigned this returns an empty string, so the grid shows blank text
            ' rather than a null.
            If _band IsNot Nothing Then Return _band.Name
            Return ""
        End Get

    End Property

    Private _items As Integer

    <Browsable(True)> _
    <[ReadOnly](True)> _
    <Bindable(False)> _
    <Category("General")> _
    <Description("Number of items")> _
    <DefaultValue("")> _
    Public Property Items() As Integer
        Get
            Return _items
        End Get
        Set(ByVal value As Integer)
            _items = value
        End Set
    End Property

End Class
