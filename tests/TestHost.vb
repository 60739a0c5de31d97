Imports Microsoft.VisualStudio.Tools.Applications
Imports Visio = Microsoft.Office.Interop.Visio

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The add-in loaded on the Visio stand-in as VSTO loads it, for one test: the application, the
''' add-in, its ribbon; Dispose shuts the add-in down.
''' </summary>
Friend NotInheritable Class TestHost
    Implements IDisposable

    Public ReadOnly App As Visio.Application
    Public ReadOnly Loader As AddInLoader

    Public Sub New(Optional ByVal version As String = "16.0", Optional ByVal language As Integer = 1033)
        App = New Visio.Application(version, language)
        Loader = AddInLoader.Load(GetType(ThisAddIn).Assembly, New Dictionary(Of String, Object) From {{"Application", App}})
    End Sub

    Public ReadOnly Property AddIn() As ThisAddIn
        Get
            Return DirectCast(Loader.AddIn, ThisAddIn)
        End Get
    End Property

    Public Shared Function DataFile(ByVal name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    ''' <summary>The example Nortavel stencil, opened read-only as the add-in's host opens it.</summary>
    Public Function OpenStencil() As Visio.Document
        Return App.Documents.OpenEx(DataFile("Nortavel.vss"), Visio.VisOpenSaveArgs.visOpenRO)
    End Function

    ''' <summary>
    ''' Runs code that should show no message box. The add-in reports its errors in message boxes:
    ''' one shown anyway is closed and fails the test instead of blocking it.
    ''' </summary>
    Public Shared Function Quietly(Of T)(ByVal body As Func(Of T)) As T
        Using dialogs As New DialogAnswerer()
            Dim result = body()
            Assert.Empty(dialogs.Shown)
            Return result
        End Using
    End Function

    Public Shared Sub Quietly(ByVal body As Action)
        Quietly(Function()
                    body()
                    Return True
                End Function)
    End Sub

    ''' <summary>
    ''' Runs the message loop, through which the panel's background workers report: until the
    ''' condition holds (failing after 30 s), or for a moment without one.
    ''' </summary>
    Public Shared Sub Pump(Optional ByVal until As Func(Of Boolean) = Nothing)
        Dim limit = DateTime.UtcNow.AddMilliseconds(If(until Is Nothing, 300, 30000))
        While If(until Is Nothing, DateTime.UtcNow < limit, Not until())
            Assert.True(DateTime.UtcNow < limit, "The panel's worker did not finish.")
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    ''' <summary>Lets the workers of this test finish (answering what they show), then shuts the add-in down.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Using New DialogAnswerer()
            Pump()
        End Using
        Loader.Unload()
    End Sub
End Class

''' <summary>
''' Answers the message boxes and dialogs the code under test shows: a timer in the dialog's own
''' modal loop records each one's caption and text and closes it with the chosen result, after
''' prepare (when given) has filled it in as a user would.
''' </summary>
Friend NotInheritable Class DialogAnswerer
    Implements IDisposable

    Private ReadOnly _timer As New Timer() With {.Interval = 50}
    Private ReadOnly _answer As DialogResult
    Private ReadOnly _prepare As Action(Of Form)
    Private ReadOnly _known As New HashSet(Of Form)
    Public ReadOnly Shown As New List(Of String)

    Public Sub New(Optional ByVal answer As DialogResult = DialogResult.OK, Optional ByVal prepare As Action(Of Form) = Nothing)
        _answer = answer
        _prepare = prepare
        For Each f As Form In Application.OpenForms
            _known.Add(f)
        Next
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If _known.Contains(f) OrElse Not f.Modal OrElse Not f.Visible Then Continue For
            _known.Add(f)
            Shown.Add(f.Text & ": " & DialogText(f))
            If _prepare IsNot Nothing Then _prepare(f)
            f.DialogResult = _answer
            f.Close()
        Next
    End Sub

    ''' <summary>The text of a message box (Mono keeps it in a field), else the dialog's labels.</summary>
    Private Shared Function DialogText(ByVal f As Form) As String
        Dim field = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If field IsNot Nothing Then Return CStr(field.GetValue(f))
        Return String.Join(" ", f.Controls.OfType(Of Label)().Select(Function(l) l.Text))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
