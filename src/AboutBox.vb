' Fills an About dialog from the application's assembly information when the form loads, then
' searches for the help file whose name comes from the resources. The load handler tries the
' executing assembly's folder, the current directory, the application folder and finally each
' loaded assembly's folder, storing the first match in HelpProvider1.HelpNamespace. The Help
' button opens whatever path that search left behind, so it relies on the load handler having run
' first.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Reflection

Public NotInheritable Class AboutBox

    Private Sub AboutBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set the title of the form.
        Dim ApplicationTitle As String
        ' An empty title falls back to the assembly name stripped of any extension.
        If My.Application.Info.Title <> "" Then
            ApplicationTitle = My.Application.Info.Title
        Else
            ApplicationTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = String.Format("About {0}", ApplicationTitle)
        ' Initialize all of the text displayed on the About Box.
        Me.LabelProductName.Text = My.Application.Info.ProductName
        Me.LabelVersion.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)
        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Me.LabelCompanyName.Text = My.Application.Info.CompanyName
        Me.TextBoxDescription.Text = My.Application.Info.Description

        Dim HelpFileName As String = My.Resources.Resources.HelpFileName
        ' The bare file name is stored first, so it is what remains whenever no folder below
        ' matches.
        HelpProvider1.HelpNamespace = HelpFileName
        ' CodeBase is a file URI; its local path gives the assembly's original folder, which can
        ' differ from Location when the assembly is shadow-copied.
        Dim helpFilePath As String = Path.Combine _
            (Path.GetDirectoryName(New Uri(Assembly.GetExecutingAssembly.CodeBase).LocalPath), HelpFileName)
        If File.Exists(helpFilePath) Then
            HelpProvider1.HelpNamespace = helpFilePath
        ElseIf File.Exists(My.Computer.FileSystem.CurrentDirectory & "\" & HelpFileName) Then
            HelpProvider1.HelpNamespace = My.Computer.FileSystem.CurrentDirectory & "\" & HelpFileName
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\" & HelpFileName) Then
            HelpProvider1.HelpNamespace = My.Application.Info.DirectoryPath & "\" & HelpFileName
        ElseIf Not File.Exists(HelpProvider1.HelpNamespace) Then
            For i As Integer = 0 To My.Application.Info.LoadedAssemblies.Count - 1
                ' Assemblies made in memory (dynamic) have no folder, and their Location throws.
                If My.Application.Info.LoadedAssemblies(i).IsDynamic Then Continue For
                Dim assemblyDirectory As String = My.Application.Info.LoadedAssemblies(i).Location
                ' An empty Location stays empty, so the test below becomes "\" plus the name, a
                ' path from the drive root.
                If assemblyDirectory <> "" Then assemblyDirectory = Path.GetDirectoryName(assemblyDirectory)
                If File.Exists(assemblyDirectory & "\" & HelpFileName) Then
                    HelpProvider1.HelpNamespace = assemblyDirectory & "\" & HelpFileName
                    Exit For
                End If
            Next
        End If
        ' The warning only reports the failed search; the dialog still opens.
        If Not File.Exists(HelpProvider1.HelpNamespace) Then
            MessageBox.Show("Unable to find " & HelpProvider1.HelpNamespace, "File path error")
        End If
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

    Private Sub ButtonHelp_Click(sender As System.Object, e As System.EventArgs) Handles ButtonHelp.Click
        ' Opens the path chosen during load, or the bare name when nothing was found.
        Help.ShowHelp(Me, HelpProvider1.HelpNamespace)
    End Sub

End Class
