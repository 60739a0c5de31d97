Imports System.IO
Imports System.Globalization
Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' Shared helpers of the add-in: logging and showing exceptions, loading the project's resource
''' strings, and the enums the product selector and the shape changer use.
''' </summary>
Public Module Common

    ''' <summary>The four bands of the product selector, as nicAnchorBar.Workers.vb numbers them.</summary>
    Public Enum GroupType
        ByProductLine = 1
        ByRange = 2
        ByStencil = 3
        ByPartNumber = 4
    End Enum

    ''' <summary>How a connector is routed (ShapeChanger.SetLineRouteStyle).</summary>
    Public Enum EnumLineStyle
        AsPage
        RightAngled
        Straight
        Curved
    End Enum

    ''' <summary>The log file, in the temp folder.</summary>
    Public ReadOnly Property LogFileName() As String
        Get
            Return Path.Combine(Path.GetTempPath(), "MineRo.log")
        End Get
    End Property

    ''' <summary>Writes the exception to the trace listeners and to the log file.</summary>
    Public Sub LogException(ByVal ex As Exception)
        If ex Is Nothing Then Return
        Dim text As String = String.Format(CultureInfo.InvariantCulture, "{0:u} {1}", DateTime.Now, ex.ToString())
        Trace.WriteLine(text)
        Try
            File.AppendAllText(LogFileName, text & Environment.NewLine)
        Catch ioEx As IOException
            Trace.WriteLine(ioEx.Message)
        End Try
    End Sub

    ''' <summary>Shows the exception to the user, with the application's name as the caption.</summary>
    Public Sub DisplayException(ByVal visioApplication As Visio.Application, ByVal ex As Exception)
        If ex Is Nothing Then Return
        Dim caption As String = StringUtils.LoadString("SampleAppName")
        If visioApplication IsNot Nothing Then
            caption = caption & " - " & visioApplication.Name
        End If
        MessageBox.Show(ex.Message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>Runs a change of the explorer tree on the tree's own thread (the undo units).</summary>
    Friend Sub RunOnTree(ByVal tree As TreeView, ByVal change As Action)
        If tree IsNot Nothing AndAlso tree.InvokeRequired Then
            tree.Invoke(change)
        Else
            change()
        End If
    End Sub

    Public NotInheritable Class StringUtils

        Private Sub New()
        End Sub

        ''' <summary>Returns the project's resource string of that name, in the current UI culture.</summary>
        Public Shared Function LoadString(ByVal name As String) As String
            Return My.Resources.ResourceManager.GetString(name, CultureInfo.CurrentUICulture)
        End Function

    End Class

End Module
