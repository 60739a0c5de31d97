' Holds a band's details for a property grid, where every property is shown read-only under
' "General". Setting GroupType also rewrites the Name label, and Items stores a count.
Imports System.ComponentModel

Public Class nicBand
    ''' <summary>
    ''' Only the GroupType setter writes this field, so Name returns Nothing until GroupType has
    ''' been set.
    ''' </summary>
    Private _name As String
    Private _groupType As Integer
    Private _items As Integer

    <CategoryAttribute("General")> _
    <BrowsableAttribute(True)> _
    <DescriptionAttribute("Name")> _
    <DefaultValue("")> _
    <BindableAttribute(False)> _
    <[ReadOnly](True)> Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    <CategoryAttribute("General")> _
    <BindableAttribute(False)> _
    <BrowsableAttribute(True)> _
    <DescriptionAttribute("Group Type")> _
    <DefaultValue("")> _
    <[ReadOnly](True)> _
    Public Property GroupType() As Integer
        Get
            Return _groupType
        End Get
        Set(value As Integer)
            _groupType = value
            ' Each setter call rebuilds the label from the new value. For example, setting ByRange
            ' makes Name return "By Range / Master : Product Line", and any value outside the four
            ' listed cases gives "By Unknown".
            Select Case _groupType
                Case Common.GroupType.ByProductLine
                    _name = "By Product Line / Master : Range"
                Case Common.GroupType.ByRange
                    _name = "By Range / Master : Product Line"
                Case Common.GroupType.ByStencil
                    _name = "By Stencil / Master"
                Case Common.GroupType.ByPartNumber
                    _name = "By Part Number"
                Case Else
                    _name = "By Unknown"
            End Select
        End Set
    End Property


    <DescriptionAttribute("Number of items"), _
     BrowsableAttribute(True), _
     CategoryAttribute("General"), _
     DefaultValueAttribute(""), _
     [ReadOnly](True), _
     BindableAttribute(False)> _
    Public Property Items() As Integer
        Get
            Return _items
        End Get
        Set(value As Integer)
            ' The value is stored as given, with no range check, so zero or negative counts are
            ' kept.
            _items = value
        End Set
    End Property
End Class
