Imports System.IO
Imports Microsoft.VisualStudio.Tools.Applications
Imports Visio = Microsoft.Office.Interop.Visio

''' <summary>
''' The start: plays Visio and the VSTO runtime on the stand-ins and no more. It creates the Visio
''' application, loads the add-in from MineRo.dll as VSTO does, and shows the host window; once it
''' is up, a drawing is made from the Nortavel template (whose document-created event queues the
''' NortavelIC marker) and the Nortavel stencil is docked in it as the drawing is created, the way
''' Visio opens a template's stencils with the drawing made from it: before the queued marker runs,
''' so the MineRo Explorer panel the marker opens reads the docked stencil's products. Closing the
''' window quits Visio and shuts the add-in down.
''' Arguments: [--version N.N] [--language 1033|1036].
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args As String())
        ' VSTO runs an add-in in an application domain of its own, where no program is the entry
        ' assembly (Visio isn't managed): the host runs there too.
        Dim domain = AppDomain.CreateDomain("MineRo", Nothing, AppDomain.CurrentDomain.SetupInformation)
        domain.SetData("args", args)
        domain.DoCallBack(AddressOf Run)
    End Sub

    Private Sub Run()
        Dim args = DirectCast(AppDomain.CurrentDomain.GetData("args"), String())
        Dim version = ArgumentAfter(args, "--version", "16.0")
        Dim language = CInt(ArgumentAfter(args, "--language", "1033"))
        Dim folder = AppDomain.CurrentDomain.BaseDirectory

        Application.EnableVisualStyles()
        ' As under Visio (.NET's default), an exception that escapes a handler of the add-in's panel
        ' is shown in the exception dialog and the host carries on; Mono's default closes the window.
        AddHandler Application.ThreadException, Sub(sender, e)
                                                    Using box As New ThreadExceptionDialog(e.Exception)
                                                        If box.ShowDialog() = DialogResult.Abort Then Application.Exit()
                                                    End Using
                                                End Sub
        Dim app As New Visio.Application(version, language)
        Dim loader = AddInLoader.Load(Path.Combine(folder, "MineRo.dll"), New Dictionary(Of String, Object) From {{"Application", app}})
        Dim host As New Visio.HostWindow(app, loader.Ribbon)
        Dim docker As New StencilDocker(app, Path.Combine(folder, "data", "Nortavel.vss"))
        AddHandler host.Shown, Sub() app.Documents.Add(Path.Combine(folder, "data", "Nortavel.vst"))
        Application.Run(host)
        loader.Unload()
    End Sub

    Private Function ArgumentAfter(ByVal args As String(), ByVal name As String, ByVal fallback As String) As String
        Dim i = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), fallback)
    End Function

    ''' <summary>
    ''' Docks the stencil, read-only, in the window of the first drawing created, while Visio is
    ''' announcing the new drawing (DocumentCreated), as a template's own stencils are docked.
    ''' </summary>
    Private NotInheritable Class StencilDocker
        Implements Visio.IVisEventProc

        Private ReadOnly _app As Visio.Application
        Private ReadOnly _stencil As String
        Private ReadOnly _created As Visio.Event

        Public Sub New(ByVal app As Visio.Application, ByVal stencil As String)
            _app = app
            _stencil = stencil
            _created = app.EventList.AddAdvise(Visio.VisEventCodes.visEvtCodeDocCreate, Me, "", "")
        End Sub

        Public Function VisEventProc(ByVal nEventCode As Short, ByVal pSourceObj As Object, ByVal nEventID As Integer, ByVal nEventSeqNum As Integer, ByVal pSubjectObj As Object, ByVal vMoreInfo As Object) As Object Implements Visio.IVisEventProc.VisEventProc
            _created.Delete()
            _app.Documents.OpenEx(_stencil, CShort(Visio.VisOpenSaveArgs.visOpenRO + Visio.VisOpenSaveArgs.visOpenDocked))
            Return Nothing
        End Function
    End Class

End Module
