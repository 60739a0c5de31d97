Imports System.IO
Imports Microsoft.VisualStudio.Tools.Applications
Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' The start: plays Visio and the VSTO runtime on the stand-ins and no more. It creates the Visio
''' application, loads the add-in from MineRo.dll as VSTO does, and shows the host window; once it
''' is up, a drawing is made from the Nortavel template (whose document-created event queues the
''' NortavelIC marker) and the Nortavel stencil is docked in it. Closing the window quits Visio and
''' shuts the add-in down.
''' Arguments: [--version N.N] [--language 1033|1036].
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args As String())
        Dim version = ArgumentAfter(args, "--version", "16.0")
        Dim language = CInt(ArgumentAfter(args, "--language", "1033"))
        Dim folder = AppDomain.CurrentDomain.BaseDirectory

        Application.EnableVisualStyles()
        Dim app As New Visio.Application(version, language)
        Dim loader = AddInLoader.Load(Path.Combine(folder, "MineRo.dll"), New Dictionary(Of String, Object) From {{"Application", app}})
        Dim host As New Visio.HostWindow(app, loader.Ribbon)
        AddHandler host.Shown, Sub()
                                   app.Documents.Add(Path.Combine(folder, "data", "Nortavel.vst"))
                                   app.Documents.OpenEx(Path.Combine(folder, "data", "Nortavel.vss"), CShort(Visio.VisOpenSaveArgs.visOpenRO + Visio.VisOpenSaveArgs.visOpenDocked))
                               End Sub
        Application.Run(host)
        loader.Unload()
    End Sub

    Private Function ArgumentAfter(ByVal args As String(), ByVal name As String, ByVal fallback As String) As String
        Dim i = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), fallback)
    End Function

End Module
