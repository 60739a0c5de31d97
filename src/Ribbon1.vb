Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Visio
Imports Office = Microsoft.Office.Core
Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' Office calls the ribbon callbacks through COM by the names given in Ribbon1.xml, so the class
''' must be COM-visible and the callbacks public.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> _
Public Class Ribbon1
    Implements Office.IRibbonExtensibility

    Private _ribbon As IRibbonUI

    ''' <summary>
    ''' This custom XML defines the contents of the application’s Ribbon customizations.
    ''' </summary>
    Public Function GetCustomUI(ByVal ribbonId As String) As String Implements Office.IRibbonExtensibility.GetCustomUI
        ' The resource name is the root namespace followed by the file name, and the lookup
        ' ignores case.
        Return GetResourceText("MineRo.Ribbon1.xml")
    End Function

    ' This member is a Ribbon callback. It assigns the Ribbon object, creating an instance
    ' variable that can be used later to invalidate controls or otherwise access the Ribbon.
    Public Sub RibbonLoad(ByVal ribbonUi As IRibbonUI)
        ' The reference is kept so controls can be invalidated later. Office calls getEnabled,
        ' getLabel and similar callbacks again only after invalidation.
        _ribbon = ribbonUi
    End Sub

    ' Callback for Ribbon controls with onAction callback attribute.
    Public Sub OnAction(ByRef control As IRibbonControl)

        ' These ids must match the control ids in Ribbon1.xml. An unmatched id does nothing.
        Select Case control.Id

            Case "buttonOpenNCSWindow"
                Globals.ThisAddIn.OnActionToggleNCSWindow()
            Case "buttonOpenNCSSettings"
                Globals.ThisAddIn.OnActionOpenSettings()
            Case "buttonOpenNCSAbout"
                Globals.ThisAddIn.OnActionOpenAbout()
            Case "buttonReport1"
                Globals.ThisAddIn.OnActionRunReport1()
            Case "buttonReport2"
                Globals.ThisAddIn.OnActionRunReport2()

        End Select

    End Sub

    ' Callback for Ribbon controls with getEnabled callback attribute.
    Public Function GetEnabled(ByVal control As IRibbonControl) As Object
        Select Case control.Id

            Case "buttonOpenNCSWindow"
                Return True
            Case "buttonOpenNCSSettings"
                Return True
            Case "buttonReport1"
                Return True
            Case "buttonReport2"
                Return True
            Case "buttonOpenNCSAbout"
                Return True

        End Select

        ' Controls whose id is not listed are disabled.
        Return False
    End Function

    ' Callback for Ribbon controls with getLabel callback attribute.
    Public Function GetLabel(ByVal control As IRibbonControl) As String
        Dim label As String = ""

        Select Case control.Id

            Case "buttonOpenNCSWindow"
                label = "MineRo Explorer"
            Case "buttonOpenNCSSettings"
                label = "Settings"
            Case "buttonOpenNCSAbout"
                label = "About"
            Case "buttonReport1"
                label = "BoM Summary"
            Case "buttonReport2"
                label = "BoM"
        End Select

        ' Controls whose id is not listed get an empty label.
        Return label
    End Function

    ' Callback for Ribbon controls with getSupertip callback attribute.
    Public Function GetSupertip(ByVal control As IRibbonControl) As String
        Select Case control.Id

            Case "buttonOpenNCSWindow"
                Return "Click to toggle the visibility of the MineRo NVT Explorer window"

            Case "buttonOpenNCSSettings"
                Return "Click to open the Nortavel NVT Settings dialog"
            Case "buttonOpenNCSAbout"
                Return "Click to open the Nortavel NVT About dialog"
            Case "buttonReport1"
                Return "Click to run the Nortavel Cabling Solutions BoM Summary report"
            Case "buttonReport2"
                Return "Click to run the Nortavel Cabling Solutions BoM report"
        End Select
        Return ""
    End Function


    ''' <summary>
    ''' Looks through the child windows of every window showing this document for one captioned
    ''' "MineRo Explorer", and returns the visibility of the first match. Returns False for
    ''' Nothing or when no such window exists. The caption must stay identical to the one used for
    ''' that window.
    ''' </summary>
    Public Shared Function IsExplorerWindowOpen(ByVal document As Visio.Document) As Boolean
        If document IsNot Nothing Then
            For Each w As Visio.Window In document.Application.Windows
                If w.Document Is document Then
                    For Each tw As Visio.Window In w.Windows
                        If tw.Caption = "MineRo Explorer" Then
                            Return tw.Visible
                        End If
                    Next
                End If
            Next
        End If
        Return False
    End Function

    ' Callback for Ribbon controls with getVisible callback attribute.
    Public Function GetVisible(ByVal control As IRibbonControl) As Boolean
        Select Case control.Id

            Case "buttonOpenNCSWindow"
                Return True
            Case "buttonOpenNCSSettings"
                Return True
            Case "buttonOpenNCSAbout"
                Return True
            Case "buttonReport1"
                Return True
            Case "buttonReport2"
                Return True

        End Select
        ' Controls whose id is not listed are hidden.
        Return False
    End Function


    ''' <summary>
    ''' Compares the name against every manifest resource without regard to case. Returns Nothing
    ''' when none matches, and GetCustomUI passes that on to Office.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames = asm.GetManifestResourceNames()
        For i = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As IO.StreamReader = New IO.StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function

End Class
